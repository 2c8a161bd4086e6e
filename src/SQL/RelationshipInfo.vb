' Presents one relationship row as typed read-only properties, each reading its same-named column
' from the wrapped row on every access, so values follow the row's current contents. Both ends of
' the relationship are given as integer keys for a table and a field, and the two cascade settings
' come back as Smo ForeignKeyAction values cast from the stored number.
Imports Microsoft.SqlServer.Management.Smo

Namespace SQL
	Public Class RelationshipInfo
		Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)

		End Sub

		Public ReadOnly Property rl_pk As Integer
			Get
				Return Data("rl_pk")
			End Get
		End Property

		Public ReadOnly Property rl_tbl_pk As Integer
			Get
				Return Data("rl_tbl_pk")
			End Get
		End Property

		Public ReadOnly Property rl_name As String
			Get
				Return Data("rl_name")
			End Get
		End Property

		Public ReadOnly Property rl_desc As String
			Get
				Return Data("rl_desc")
			End Get
		End Property

		''' <summary>
		''' Table and field on each side are held as integer keys rather than names, so turning them
		''' into objects is up to the caller.
		''' </summary>
		Public ReadOnly Property rl_PrimaryKeyTable As Integer
			Get
				Return Data("rl_PrimaryKeyTable")
			End Get
		End Property

		Public ReadOnly Property rl_PrimaryKeyField As Integer
			Get
				Return Data("rl_PrimaryKeyField")
			End Get
		End Property

		Public ReadOnly Property rl_ForeignKeyTable As Integer
			Get
				Return Data("rl_ForeignKeyTable")
			End Get
		End Property

		Public ReadOnly Property rl_ForeignKeyField As Integer
			Get
				Return Data("rl_ForeignKeyField")
			End Get
		End Property

		Public ReadOnly Property rl_EnforceInsertsUpdates As Boolean
			Get
				Return Data("rl_EnforceInsertsUpdates")
			End Get
		End Property

		''' <summary>
		''' The stored number is cast straight to ForeignKeyAction with no range check, so a value
		''' with no matching member still comes back as that number.
		''' </summary>
		Public ReadOnly Property rl_CascadeUpdates As ForeignKeyAction
			Get
				Return CType(Data("rl_CascadeUpdates"), ForeignKeyAction)
			End Get
		End Property

		Public ReadOnly Property rl_CascadeDeletes As ForeignKeyAction
			Get
				Return CType(Data("rl_CascadeDeletes"), ForeignKeyAction)
			End Get
		End Property

		Public ReadOnly Property rl_enforcereplication As Boolean
			Get
				Return Data("rl_enforcereplication")
			End Get
		End Property

		Public ReadOnly Property rl_checkexistingdata As Boolean
			Get
				Return Data("rl_checkexistingdata")
			End Get
		End Property

		Public ReadOnly Property rl_timestamp As Date
			Get
				Return Data("rl_timestamp")
			End Get
		End Property

	End Class

End Namespace
