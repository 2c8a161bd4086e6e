' Wraps one table-definition row, returning each same-named column as the declared type on every
' read.
Namespace SQL
	Public Class TableInfo
		Inherits DataRowWrapper

		Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

		Public ReadOnly Property tbl_pk As Integer
			Get
				Return Data("tbl_pk")
			End Get
		End Property

		Public ReadOnly Property tbl_db_pk As Integer
			Get
				Return Data("tbl_db_pk")
			End Get
		End Property

		Public ReadOnly Property tbl_name As String
			Get
				Return Data("tbl_name")
			End Get
		End Property

		Public ReadOnly Property tbl_desc As String
			Get
				Return Data("tbl_desc")
			End Get
		End Property

		''' <summary>
		''' Read as a Boolean flag stored on the table row itself.
		''' </summary>
		Public ReadOnly Property tbl_createsps As Boolean
			Get
				Return Data("tbl_createsps")
			End Get
		End Property

		''' <summary>
		''' The filegroup is held as an integer key, not as a filegroup name.
		''' </summary>
		Public ReadOnly Property tbl_filegroup As Integer
			Get
				Return Data("tbl_filegroup")
			End Get
		End Property

		Public ReadOnly Property tbl_timestamp As Date
			Get
				Return Data("tbl_timestamp")
			End Get
		End Property

        Public ReadOnly Property tbl_schema As String
            Get
                Return Data("tbl_schema")
            End Get
        End Property

    End Class

End Namespace
