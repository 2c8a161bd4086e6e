' Wraps one view-definition row, giving its name, schema, SQL text, schema-binding flag and
' priority as typed properties read from the row on each access.
Namespace SQL
	Public Class ViewInfo
        Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)

		End Sub

		Public ReadOnly Property vw_pk As Integer
			Get
				Return Data("vw_pk")
			End Get
		End Property

		Public ReadOnly Property vw_db_pk As Integer
			Get
				Return Data("vw_db_pk")
			End Get
		End Property

		Public ReadOnly Property vw_name As String
			Get
				Return Data("vw_name")
			End Get
		End Property

		Public ReadOnly Property vw_desc As String
			Get
				Return Data("vw_desc")
			End Get
		End Property

		''' <summary>
		''' Returned exactly as stored, with none of the MAX-type rewriting that TriggerInfo applies
		''' to its code.
		''' </summary>
		Public ReadOnly Property vw_sqltext As String
			Get
				Return Data("vw_sqltext")
			End Get
		End Property

		Public ReadOnly Property vw_bindtoschema As Boolean
			Get
				Return Data("vw_bindtoschema")
			End Get
		End Property

		Public ReadOnly Property vw_created As Date
			Get
				Return Data("vw_created")
			End Get
		End Property

		Public ReadOnly Property vw_schema As String
			Get
				Return Data("vw_schema")
			End Get
		End Property

		''' <summary>
		''' A plain integer, and nothing in this class gives it an ordering meaning.
		''' </summary>
		Public ReadOnly Property vw_priority As Integer
			Get
				Return Data("vw_priority")
			End Get
		End Property

	End Class

End Namespace
