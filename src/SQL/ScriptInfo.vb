' Wraps one deployment-script row, exposing its columns as typed read-only properties that read
' the row on each access. sc_Type is cast from its stored integer to DBEScriptType, and sc_Sql
' returns the script text exactly as stored.
Namespace SQL
	Public Class ScriptInfo
		Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

		Public ReadOnly Property sc_pk As Integer
			Get
				Return Data("sc_pk")
			End Get
		End Property

		Public ReadOnly Property sc_dbe_pk As Integer
			Get
				Return Data("sc_dbe_pk")
			End Get
		End Property

		Public ReadOnly Property sc_db_ToExecuteOn As Integer
			Get
				Return Data("sc_db_ToExecuteOn")
			End Get
		End Property

		''' <summary>
		''' The cast does no range check, so an integer with no matching DBEScriptType member still
		''' comes back as that number.
		''' </summary>
		Public ReadOnly Property sc_Type As DBEScriptType
			Get
				Return CType(Data("sc_Type"), DBEScriptType)
			End Get
		End Property

		''' <summary>
		''' Priority is used to indicate at what relative stage of the deployment this script should be run.
		''' </summary>
		''' <returns></returns>
		Public ReadOnly Property sc_Priority As Integer
			Get
				Return Data("sc_Priority")
			End Get
		End Property

		Public ReadOnly Property sc_Description As String
			Get
				Return Data("sc_Description")
			End Get
		End Property

		Public ReadOnly Property sc_Sql As String
			Get
				Return Data("sc_Sql")
			End Get
		End Property

		Public ReadOnly Property sc_CreatedAt As Date
			Get
				Return Data("sc_CreatedAt")
			End Get
		End Property

		Public ReadOnly Property sc_Version As Integer
			Get
				Return Data("sc_Version")
			End Get
		End Property

	End Class

End Namespace
