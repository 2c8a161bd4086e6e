' Wraps one view-index row, exposing its name, clustering, uniqueness, index type, fill factor and
' padding settings as typed read-only properties that read the row on each access.
Namespace SQL
	Public Class ViewIndexInfo
		Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

		Public ReadOnly Property vidx_pk As Integer
			Get
				Return Data("vidx_pk")
			End Get
		End Property

		Public ReadOnly Property vidx_vw_pk As Integer
			Get
				Return Data("vidx_vw_pk")
			End Get
		End Property

		Public ReadOnly Property vidx_name As String
			Get
				Return Data("vidx_name")
			End Get
		End Property

		Public ReadOnly Property vidx_desc As String
			Get
				Return Data("vidx_desc")
			End Get
		End Property

		Public ReadOnly Property vidx_clustered As Boolean
			Get
				Return Data("vidx_clustered")
			End Get
		End Property

		Public ReadOnly Property vidx_unique As Boolean
			Get
				Return Data("vidx_unique")
			End Get
		End Property

		''' <summary>
		''' The index type stays the raw stored integer rather than an enum, so interpreting it
		''' falls to callers.
		''' </summary>
		Public ReadOnly Property vidx_indextype As Integer
			Get
				Return Data("vidx_indextype")
			End Get
		End Property

		''' <summary>
		''' The fill factor is returned as stored, and nothing here limits it to a valid range.
		''' </summary>
		Public ReadOnly Property vidx_fillfactor As Integer
			Get
				Return Data("vidx_fillfactor")
			End Get
		End Property

		Public ReadOnly Property vidx_padindex As Boolean
			Get
				Return Data("vidx_padindex")
			End Get
		End Property

		Public ReadOnly Property vidx_timestamp As Date
			Get
				Return Data("vidx_timestamp")
			End Get
		End Property

	End Class

End Namespace
