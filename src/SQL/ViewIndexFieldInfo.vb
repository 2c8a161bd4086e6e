' Wraps one row describing a field of a view index, reading each same-named column on every
' access; idf_vidx_pk links the field to its index by integer key.
Namespace SQL
	Public Class ViewIndexFieldInfo
		Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

		Public ReadOnly Property idf_pk As Integer
			Get
				Return Data("idf_pk")
			End Get
		End Property

		Public ReadOnly Property idf_vidx_pk As Integer
			Get
				Return Data("idf_vidx_pk")
			End Get
		End Property

		Public ReadOnly Property idf_fieldname As String
			Get
				Return Data("idf_fieldname")
			End Get
		End Property

		''' <summary>
		''' Direction is returned as the raw stored integer, with no enum or range check.
		''' </summary>
		Public ReadOnly Property idf_direction As Integer
			Get
				Return Data("idf_direction")
			End Get
		End Property

		Public ReadOnly Property idf_timestamp As Date
			Get
				Return Data("idf_timestamp")
			End Get
		End Property

	End Class

End Namespace
