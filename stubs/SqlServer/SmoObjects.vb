' Stands in for the SMO objects the project works with (Microsoft.SqlServer.Management.Smo): Database,
' FileGroup, DataFile, Schema, Table, View, Column, DefaultConstraint, ExtendedProperty, Index,
' IndexedColumn, ForeignKey, ForeignKeyColumn, Trigger and SqlAssembly, each acting on the server's catalog
' as SQL Server would.
Imports System.Collections.Specialized
Imports System.Linq
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Database
        Inherits NamedSmoObject
        Implements ICreatable, IDroppable, IRenamable

        Public Sub New(server As Server, name As String)
            Me.New(server, CType(Nothing, Node))
            Me.Name = name
        End Sub

        Friend Sub New(server As Server, n As Node)
            Init(server, n, New Object() {})
            FileGroups = Coll("FileGroup", Function(k) New FileGroup(Me, k))
            Schemas = Coll("Schema", Function(k) New Schema(Me, k))
            Tables = Coll("Table", Function(k) New Table(Me, k))
            Views = Coll("View", Function(k) New View(Me, k))
            Assemblies = Coll("SqlAssembly", Function(k) New SqlAssembly(Me, k))
        End Sub

        Public ReadOnly Property FileGroups As SmoCollection(Of FileGroup)
        Public ReadOnly Property Schemas As SmoCollection(Of Schema)
        Public ReadOnly Property Tables As SmoCollection(Of Table)
        Public ReadOnly Property Views As SmoCollection(Of View)
        Public ReadOnly Property Assemblies As SmoCollection(Of SqlAssembly)

        Public Property Collation As String
            Get
                Return CStr(G("Collation"))
            End Get
            Set(value As String)
                P("Collation") = value
            End Set
        End Property

        Public ReadOnly Property DefaultFileGroup As String
            Get
                Return CStr(G("DefaultFileGroup"))
            End Get
        End Property

        Public Sub SetDefaultFileGroup(fileGroupName As String)
            If Node Is Nothing Then
                P("DefaultFileGroup") = fileGroupName
                Return
            End If
            Dim fg As Node = Node.Find("FileGroup", fileGroupName)
            If fg Is Nothing Then Throw Failed("SetDefaultFileGroup", "The filegroup '" & fileGroupName & "' does not exist in database '" & Name & "'.")
            Node.P("DefaultFileGroup") = fg.Name
            P("DefaultFileGroup") = fg.Name
            Srv.Save()
            Srv.Write("SMO SetDefaultFileGroup Database " & Path() & " [" & fg.Name & "]")
        End Sub

        ''' <summary>Runs a batch in this database.</summary>
        Public Sub ExecuteNonQuery(sqlCommand As String)
            If Node Is Nothing Then Throw Failed("ExecuteNonQuery", "The database does not exist on the server.")
            Dim db As String = Name
            Tsql.Run(Srv, db, sqlCommand, Nothing)
        End Sub

        Friend Overrides Sub CheckCreate()
            If Not FileGroups.Contains("PRIMARY") Then FileGroups.Add(New FileGroup(Me, "PRIMARY"), 0)
            If Not Schemas.Contains("dbo") Then Schemas.Add(New Schema(Me, "dbo"))
            If String.IsNullOrEmpty(Collation) Then Collation = Srv.DefaultCollation
            If DefaultFileGroup Is Nothing Then P("DefaultFileGroup") = "PRIMARY"
        End Sub

        Friend Overrides Sub CheckDrop()
            If Same(Name, "master") Then Throw Failed("Drop", "Cannot drop the database 'master' because it is a system database.")
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub

        Public Sub Rename(newName As String) Implements IRenamable.Rename
            DoRename(newName)
        End Sub
    End Class

    ''' <summary>
    ''' Schema here can only be created; in SMO a schema can also be dropped.
    ''' </summary>
    Public Class Schema
        Inherits NamedSmoObject
        Implements ICreatable

        Public Sub New(database As Database, name As String)
            Init(database, Nothing, New Object() {"Name", name})
        End Sub

        Friend Sub New(database As Database, n As Node)
            Init(database, n, New Object() {})
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub
    End Class

    Public Class FileGroup
        Inherits NamedSmoObject
        Implements ICreatable, IAlterable, IDroppable

        Public Sub New(database As Database, name As String)
            Me.New(database, CType(Nothing, Node))
            Me.Name = name
        End Sub

        Friend Sub New(database As Database, n As Node)
            Init(database, n, New Object() {"ReadOnly", False, "IsFileStream", False})
            Files = Coll("DataFile", Function(k) New DataFile(Me, k))
        End Sub

        Public ReadOnly Property Parent As Database
            Get
                Return DirectCast(Owner, Database)
            End Get
        End Property

        Public ReadOnly Property Files As SmoCollection(Of DataFile)

        Public Property [ReadOnly] As Boolean
            Get
                Return CBool(G("ReadOnly"))
            End Get
            Set(value As Boolean)
                P("ReadOnly") = value
            End Set
        End Property

        Public Property IsFileStream As Boolean
            Get
                Return CBool(G("IsFileStream"))
            End Get
            Set(value As Boolean)
                P("IsFileStream") = value
            End Set
        End Property

        Public ReadOnly Property IsDefault As Boolean
            Get
                Dim db As Node = Parent.Node
                Return Same(If(db Is Nothing, Parent.DefaultFileGroup, CStr(db.Get("DefaultFileGroup"))), Name)
            End Get
        End Property

        Friend Overrides Sub CheckDrop()
            If Same(Name, "PRIMARY") Then Throw Failed("Drop", "The primary filegroup cannot be removed.")
            If IsDefault Then Throw Failed("Drop", "The filegroup '" & Name & "' is the default filegroup and cannot be removed.")
            ' The not-empty check here looks only at tables placed on the filegroup and ignores
            ' its data files; SQL Server refuses to remove a filegroup that still holds files,
            ' while this stub drops one whose files remain as long as no table names it.
            If Node.Up.Of("Table").Any(Function(t) Same(CStr(t.Get("FileGroup")), Name)) Then Throw Failed("Drop", "The filegroup '" & Name & "' cannot be removed because it is not empty.")
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Alter() Implements IAlterable.Alter
            DoAlter()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    Public Class DataFile
        Inherits NamedSmoObject
        Implements ICreatable, IAlterable, IDroppable

        Public Sub New(fileGroup As FileGroup, name As String, fileName As String)
            Init(fileGroup, Nothing, New Object() {"Name", name, "FileName", fileName, "GrowthType", CInt(FileGrowthType.KB), "Growth", 1024.0, "MaxSize", -1.0, "Size", 0.0})
        End Sub

        Friend Sub New(fileGroup As FileGroup, n As Node)
            Init(fileGroup, n, New Object() {})
        End Sub

        Public Property GrowthType As FileGrowthType
            Get
                Return CType(CInt(G("GrowthType")), FileGrowthType)
            End Get
            Set(value As FileGrowthType)
                P("GrowthType") = CInt(value)
            End Set
        End Property

        Public Property Growth As Double
            Get
                Return CDbl(G("Growth"))
            End Get
            Set(value As Double)
                P("Growth") = value
            End Set
        End Property

        Public Property MaxSize As Double
            Get
                Return CDbl(G("MaxSize"))
            End Get
            Set(value As Double)
                P("MaxSize") = value
            End Set
        End Property

        Public Property Size As Double
            Get
                Return CDbl(G("Size"))
            End Get
            Set(value As Double)
                P("Size") = value
            End Set
        End Property

        Friend Overrides Sub CheckCreate()
            If Owner.Node.Up.Of("FileGroup").SelectMany(Function(f) f.Of("DataFile")).Any(Function(f) Same(f.Name, Name)) Then
                Throw Failed("Create", "The logical file name """ & Name & """ is already in use.")
            End If
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Alter() Implements IAlterable.Alter
            DoAlter()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    ''' <summary>What tables and views share: a database, a schema and indexes.</summary>
    Public MustInherit Class TableViewBase
        Inherits NamedSmoObject

        Friend Sub New(database As Database, n As Node, name As String)
            Init(database, n, New Object() {"Schema", "dbo"})
            If name IsNot Nothing Then Me.Name = name
            Indexes = Coll("Index", Function(k) New Index(Me, k))
        End Sub

        Public ReadOnly Property Parent As Database
            Get
                Return DirectCast(Owner, Database)
            End Get
        End Property

        Public Property Schema As String
            Get
                Return CStr(G("Schema"))
            End Get
            Set(value As String)
                P("Schema") = value
            End Set
        End Property

        Public ReadOnly Property Indexes As SmoCollection(Of Index)

        Friend Overrides ReadOnly Property SchemaKey As String
            Get
                Return Schema
            End Get
        End Property

        Friend Overrides Sub CheckCreate()
            If Owner.Node.Find("Schema", Schema) Is Nothing Then Throw Failed("Create", "The specified schema name """ & Schema & """ either does not exist or you do not have permission to use it.")
            If Tsql.FindObject(Owner.Node, Schema, Name) IsNot Nothing Then Throw Failed("Create", "There is already an object named '" & Name & "' in the database.")
        End Sub

        Friend Overrides Sub CheckAlter()
            If Owner.Node.Find("Schema", Schema) Is Nothing Then Throw Failed("Alter", "Cannot find the schema '" & Schema & "'.")
        End Sub
    End Class

    Public Class Table
        Inherits TableViewBase
        Implements ICreatable, IAlterable, IDroppable, IRenamable

        Public Sub New(database As Database, name As String)
            Me.New(database, Nothing, name)
        End Sub

        Friend Sub New(database As Database, n As Node, Optional name As String = Nothing)
            MyBase.New(database, n, name)
            Columns = Coll("Column", Function(k) New Column(Me, k))
            ForeignKeys = Coll("ForeignKey", Function(k) New ForeignKey(Me, k))
            Triggers = Coll("Trigger", Function(k) New Trigger(Me, k))
            ExtendedProperties = Coll("ExtendedProperty", Function(k) New ExtendedProperty(Me, k))
        End Sub

        Public ReadOnly Property Columns As SmoCollection(Of Column)
        Public ReadOnly Property ForeignKeys As SmoCollection(Of ForeignKey)
        Public ReadOnly Property Triggers As SmoCollection(Of Trigger)
        Public ReadOnly Property ExtendedProperties As SmoCollection(Of ExtendedProperty)

        Public Property FileGroup As String
            Get
                Return If(CStr(G("FileGroup")), "")
            End Get
            Set(value As String)
                P("FileGroup") = value
            End Set
        End Property

        ''' <summary>The foreign keys, in this database's tables, that reference this table.</summary>
        Public Function EnumForeignKeys() As DataTable
            Dim t As New DataTable
            t.Columns.Add("Table_Schema", GetType(String))
            t.Columns.Add("Table_Name", GetType(String))
            t.Columns.Add("Name", GetType(String))
            If Parent.Node IsNot Nothing Then
                For Each k As Node In Parent.Node.Of("Table")
                    For Each fk As Node In k.Of("ForeignKey").Where(Function(f) References(f))
                        t.Rows.Add(k.Get("Schema"), k.Name, fk.Name)
                    Next
                Next
            End If
            Return t
        End Function

        Private Function References(fk As Node) As Boolean
            Return Same(CStr(fk.Get("ReferencedTable")), Name) AndAlso Same(CStr(fk.Get("ReferencedTableSchema")), Schema)
        End Function

        Friend Overrides Sub CheckCreate()
            MyBase.CheckCreate()
            If Columns.Count = 0 Then Throw Failed("Create", "A table must have at least one column.")
            If FileGroup = "" Then FileGroup = CStr(Owner.Node.Get("DefaultFileGroup"))
            If Owner.Node.Find("FileGroup", FileGroup) Is Nothing Then Throw Failed("Create", "Invalid filegroup '" & FileGroup & "' specified.")
        End Sub

        Friend Overrides Sub CheckDrop()
            For Each k As Node In Node.Up.Of("Table").Where(Function(x) x IsNot Node)
                Dim fk As Node = k.Of("ForeignKey").FirstOrDefault(Function(f) References(f))
                If fk IsNot Nothing Then Throw Failed("Drop", "Could not drop object '" & Path() & "' because it is referenced by a FOREIGN KEY constraint ('" & fk.Name & "').")
            Next
        End Sub

        Friend Overrides Sub Renamed(oldName As String)
            For Each fk As Node In Node.Up.Of("Table").SelectMany(Function(k) k.Of("ForeignKey"))
                If Same(CStr(fk.Get("ReferencedTable")), oldName) AndAlso Same(CStr(fk.Get("ReferencedTableSchema")), Schema) Then fk.P("ReferencedTable") = Name
            Next
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Alter() Implements IAlterable.Alter
            DoAlter()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub

        Public Sub Rename(newName As String) Implements IRenamable.Rename
            DoRename(newName)
        End Sub
    End Class

    ''' <summary>
    ''' View here can only be created; in SMO a view can also be altered and dropped.
    ''' </summary>
    Public Class View
        Inherits TableViewBase
        Implements ICreatable

        Public Sub New(database As Database, name As String)
            Me.New(database, Nothing, name)
        End Sub

        Friend Sub New(database As Database, n As Node, Optional name As String = Nothing)
            MyBase.New(database, n, name)
        End Sub

        Public Property TextBody As String
            Get
                Return CStr(G("TextBody"))
            End Get
            Set(value As String)
                P("TextBody") = value
            End Set
        End Property

        Public Property TextMode As Boolean
            Get
                Return CBool(If(G("TextMode"), True))
            End Get
            Set(value As Boolean)
                P("TextMode") = value
            End Set
        End Property

        Public Property IsSchemaBound As Boolean
            Get
                Return CBool(If(G("IsSchemaBound"), False))
            End Get
            Set(value As Boolean)
                P("IsSchemaBound") = value
            End Set
        End Property

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub
    End Class

    Public Class Column
        Inherits NamedSmoObject
        Implements ICreatable, IDroppable, IRenamable

        Private ReadOnly _Defaults As SmoCollection(Of DefaultConstraint)

        Public Sub New(table As Table, name As String, dataType As DataType)
            Me.New(table, CType(Nothing, Node))
            Me.Name = name
            Me.DataType = dataType
        End Sub

        Friend Sub New(table As Table, n As Node)
            Init(table, n, New Object() {"Nullable", True, "Identity", False, "IdentitySeed", 1L, "IdentityIncrement", 1L, "RowGuidCol", False, "IsFileStream", False})
            _Defaults = Coll("DefaultConstraint", Function(k) New DefaultConstraint(Me, k))
            ExtendedProperties = Coll("ExtendedProperty", Function(k) New ExtendedProperty(Me, k))
        End Sub

        Public ReadOnly Property Parent As Table
            Get
                Return DirectCast(Owner, Table)
            End Get
        End Property

        Public Property DataType As DataType
            Get
                Return New DataType(CType(CInt(G("SqlDataType")), SqlDataType), CInt(G("Length")), CInt(G("NumericPrecision")), CInt(G("NumericScale"))) With {.Owner = Me}
            End Get
            Set(value As DataType)
                P("SqlDataType") = CInt(value.SqlDataType)
                P("Length") = value.Length
                P("NumericPrecision") = value.NumericPrecision
                P("NumericScale") = value.NumericScale
            End Set
        End Property

        Public Property Nullable As Boolean
            Get
                Return CBool(G("Nullable"))
            End Get
            Set(value As Boolean)
                P("Nullable") = value
            End Set
        End Property

        Public Property Identity As Boolean
            Get
                Return CBool(G("Identity"))
            End Get
            Set(value As Boolean)
                P("Identity") = value
            End Set
        End Property

        Public Property IdentitySeed As Long
            Get
                Return CLng(G("IdentitySeed"))
            End Get
            Set(value As Long)
                P("IdentitySeed") = value
            End Set
        End Property

        Public Property IdentityIncrement As Long
            Get
                Return CLng(G("IdentityIncrement"))
            End Get
            Set(value As Long)
                P("IdentityIncrement") = value
            End Set
        End Property

        Public Property RowGuidCol As Boolean
            Get
                Return CBool(G("RowGuidCol"))
            End Get
            Set(value As Boolean)
                P("RowGuidCol") = value
            End Set
        End Property

        Public Property IsFileStream As Boolean
            Get
                Return CBool(G("IsFileStream"))
            End Get
            Set(value As Boolean)
                P("IsFileStream") = value
            End Set
        End Property

        ''' <summary>The column's position in its table, from 1.</summary>
        Public ReadOnly Property ID As Integer
            Get
                If Node Is Nothing Then Return 0
                ' This gives the column's 1-based position among its table's columns, renumbered
                ' after any drop. In SMO, ID is the column_id from the catalog, which SQL Server
                ' does not renumber, so gaps can appear after a column is dropped.
                Return Node.Up.Of("Column").IndexOf(Node) + 1
            End Get
        End Property

        Public ReadOnly Property DefaultConstraint As DefaultConstraint
            Get
                Return _Defaults.FirstOrDefault()
            End Get
        End Property

        Public Function AddDefaultConstraint() As DefaultConstraint
            Dim d As New DefaultConstraint(Me, CType(Nothing, Node))
            d.Name = "DF_" & Parent.Name & "_" & Name
            _Defaults.Add(d)
            Return d
        End Function

        Public ReadOnly Property ExtendedProperties As SmoCollection(Of ExtendedProperty)

        Friend Overrides Sub CheckDrop()
            Dim table As Node = Node.Up
            Dim user As Node = table.Of("Index").Concat(table.Of("ForeignKey")).FirstOrDefault(Function(i) i.Kids.Any(Function(c) Same(c.Name, Name)))
            If user IsNot Nothing Then Throw Failed("Drop", "The object '" & user.Name & "' is dependent on column '" & Name & "'.")
        End Sub

        Friend Overrides Sub Renamed(oldName As String)
            Dim table As Node = Node.Up
            For Each k As Node In table.Of("Index").Concat(table.Of("ForeignKey")).SelectMany(Function(i) i.Kids)
                If Same(k.Name, oldName) Then k.P("Name") = Name
            Next
            For Each fk As Node In table.Up.Of("Table").SelectMany(Function(t) t.Of("ForeignKey"))
                If Same(CStr(fk.Get("ReferencedTable")), table.Name) AndAlso Same(CStr(fk.Get("ReferencedTableSchema")), CStr(table.Get("Schema"))) Then
                    For Each c As Node In fk.Kids.Where(Function(x) Same(CStr(x.Get("ReferencedColumn")), oldName))
                        c.P("ReferencedColumn") = Name
                    Next
                End If
            Next
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub

        Public Sub Rename(newName As String) Implements IRenamable.Rename
            DoRename(newName)
        End Sub
    End Class

    Public Class DefaultConstraint
        Inherits NamedSmoObject
        Implements IDroppable

        Friend Sub New(column As Column, n As Node)
            Init(column, n, New Object() {})
        End Sub

        Public Property Text As String
            Get
                Return CStr(G("Text"))
            End Get
            Set(value As String)
                P("Text") = value
            End Set
        End Property

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    ''' <summary>
    ''' ExtendedProperty here has no Create, Alter or Drop; in SMO an extended property is created,
    ''' altered and dropped through those calls.
    ''' </summary>
    Public Class ExtendedProperty
        Inherits NamedSmoObject

        Public Sub New(parent As SqlSmoObject, name As String, propertyValue As Object)
            Init(parent, Nothing, New Object() {"Name", name, "Value", propertyValue})
        End Sub

        Friend Sub New(parent As SqlSmoObject, n As Node)
            Init(parent, n, New Object() {})
        End Sub

        Public Property Value As Object
            Get
                Return G("Value")
            End Get
            Set(value As Object)
                P("Value") = value
            End Set
        End Property
    End Class

    Public Class Index
        Inherits NamedSmoObject
        Implements ICreatable, IAlterable, IDroppable

        Public Sub New(parent As TableViewBase, name As String)
            Me.New(parent, CType(Nothing, Node))
            Me.Name = name
        End Sub

        Friend Sub New(parent As TableViewBase, n As Node)
            Init(parent, n, New Object() {"IndexKeyType", 0, "IsUnique", False, "IsClustered", False, "FillFactor", CByte(0), "PadIndex", False, "IgnoreDuplicateKeys", False})
            IndexedColumns = Coll("IndexedColumn", Function(k) New IndexedColumn(Me, k))
        End Sub

        Public ReadOnly Property Parent As TableViewBase
            Get
                Return DirectCast(Owner, TableViewBase)
            End Get
        End Property

        Public ReadOnly Property IndexedColumns As SmoCollection(Of IndexedColumn)

        Public Property IndexKeyType As IndexKeyType
            Get
                Return CType(CInt(G("IndexKeyType")), IndexKeyType)
            End Get
            Set(value As IndexKeyType)
                P("IndexKeyType") = CInt(value)
            End Set
        End Property

        Public Property IsUnique As Boolean
            Get
                Return CBool(G("IsUnique"))
            End Get
            Set(value As Boolean)
                P("IsUnique") = value
            End Set
        End Property

        Public Property IsClustered As Boolean
            Get
                Return CBool(G("IsClustered"))
            End Get
            Set(value As Boolean)
                P("IsClustered") = value
            End Set
        End Property

        Public Property FillFactor As Byte
            Get
                Return CByte(G("FillFactor"))
            End Get
            Set(value As Byte)
                P("FillFactor") = value
            End Set
        End Property

        Public Property PadIndex As Boolean
            Get
                Return CBool(G("PadIndex"))
            End Get
            Set(value As Boolean)
                P("PadIndex") = value
            End Set
        End Property

        Public Property IgnoreDuplicateKeys As Boolean
            Get
                Return CBool(G("IgnoreDuplicateKeys"))
            End Get
            Set(value As Boolean)
                P("IgnoreDuplicateKeys") = value
            End Set
        End Property

        ''' <summary>The T-SQL that makes the index: CREATE INDEX, or ALTER TABLE ... ADD CONSTRAINT for a table's key.</summary>
        Public Function Script() As StringCollection
            Dim cols As String = String.Join(", ", From c As IndexedColumn In IndexedColumns Select Br(c.Name) & If(c.Descending, " DESC", " ASC"))
            Dim kind As String = If(IsClustered, "CLUSTERED", "NONCLUSTERED")
            Dim target As String = Br(Parent.Schema) & "." & Br(Parent.Name)
            Dim opts As String = "PAD_INDEX = " & If(PadIndex, "ON", "OFF") & ", IGNORE_DUP_KEY = " & If(IgnoreDuplicateKeys, "ON", "OFF") & If(FillFactor > 0, ", FILLFACTOR = " & FillFactor, "") & ", ONLINE = OFF"
            Dim sql As String
            If IndexKeyType <> IndexKeyType.None AndAlso TypeOf Parent Is Table Then
                sql = "ALTER TABLE " & target & " ADD CONSTRAINT " & Br(Name) & If(IndexKeyType = IndexKeyType.DriPrimaryKey, " PRIMARY KEY ", " UNIQUE ") & kind & " (" & cols & ") WITH (" & opts & ")"
            Else
                sql = "CREATE " & If(IsUnique, "UNIQUE ", "") & kind & " INDEX " & Br(Name) & " ON " & target & " (" & cols & ") WITH (" & opts & ")"
            End If
            Return New StringCollection From {sql}
        End Function

        Private Shared Function Br(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Public Sub Create() Implements ICreatable.Create
            If Node IsNot Nothing OrElse Parent.Node Is Nothing Then Throw Failed("Create", "The index or its table is not in the state to be created.")
            Dim db As String = Parent.Parent.Name
            For Each sql As String In Script()
                Tsql.Run(Srv, db, sql, Nothing)
            Next
            Refresh()
        End Sub

        Public Sub Alter() Implements IAlterable.Alter
            DoAlter()
        End Sub

        Public Sub Alter(operation As IndexOperation)
            ' The operation argument is ignored here, and the call does a plain alter. In SMO,
            ' Alter(IndexOperation) performs the requested rebuild, reorganize or disable.
            DoAlter()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    Public Class IndexedColumn
        Inherits NamedSmoObject

        Public Sub New(index As Index, name As String)
            Me.New(index, name, False)
        End Sub

        Public Sub New(index As Index, name As String, descending As Boolean)
            Init(index, Nothing, New Object() {"Name", name, "Descending", descending})
        End Sub

        Friend Sub New(index As Index, n As Node)
            Init(index, n, New Object() {})
        End Sub

        Public Property Descending As Boolean
            Get
                Return CBool(G("Descending"))
            End Get
            Set(value As Boolean)
                P("Descending") = value
            End Set
        End Property
    End Class

    Public Class ForeignKey
        Inherits NamedSmoObject
        Implements ICreatable, IAlterable, IDroppable

        Public Sub New(table As Table, name As String)
            Me.New(table, CType(Nothing, Node))
            Me.Name = name
        End Sub

        Friend Sub New(table As Table, n As Node)
            Init(table, n, New Object() {"ReferencedTableSchema", "dbo", "IsEnabled", True, "IsChecked", True, "NotForReplication", False, "DeleteAction", 0, "UpdateAction", 0})
            Columns = Coll("ForeignKeyColumn", Function(k) New ForeignKeyColumn(Me, k))
        End Sub

        Public ReadOnly Property Columns As SmoCollection(Of ForeignKeyColumn)

        Public Property ReferencedTable As String
            Get
                Return CStr(G("ReferencedTable"))
            End Get
            Set(value As String)
                P("ReferencedTable") = value
            End Set
        End Property

        Public Property ReferencedTableSchema As String
            Get
                Return CStr(G("ReferencedTableSchema"))
            End Get
            Set(value As String)
                P("ReferencedTableSchema") = value
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return CBool(G("IsEnabled"))
            End Get
            Set(value As Boolean)
                P("IsEnabled") = value
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return CBool(G("IsChecked"))
            End Get
            Set(value As Boolean)
                P("IsChecked") = value
            End Set
        End Property

        Public Property NotForReplication As Boolean
            Get
                Return CBool(G("NotForReplication"))
            End Get
            Set(value As Boolean)
                P("NotForReplication") = value
            End Set
        End Property

        Public Property DeleteAction As ForeignKeyAction
            Get
                Return CType(CInt(G("DeleteAction")), ForeignKeyAction)
            End Get
            Set(value As ForeignKeyAction)
                P("DeleteAction") = CInt(value)
            End Set
        End Property

        Public Property UpdateAction As ForeignKeyAction
            Get
                Return CType(CInt(G("UpdateAction")), ForeignKeyAction)
            End Get
            Set(value As ForeignKeyAction)
                P("UpdateAction") = CInt(value)
            End Set
        End Property

        Friend Overrides Sub CheckCreate()
            Dim table As Node = Owner.Node
            Dim ref As Node = table.Up.Find("Table", ReferencedTable, ReferencedTableSchema)
            If ref Is Nothing Then Throw Failed("Create", "Foreign key '" & Name & "' references invalid table '" & ReferencedTableSchema & "." & ReferencedTable & "'.")
            If Columns.Count = 0 Then Throw Failed("Create", "The foreign key has no columns.")
            For Each c As ForeignKeyColumn In Columns
                If table.Find("Column", c.Name) Is Nothing Then Throw Failed("Create", "Foreign key '" & Name & "' references invalid column '" & c.Name & "' in referencing table '" & table.Name & "'.")
                If ref.Find("Column", c.ReferencedColumn) Is Nothing Then Throw Failed("Create", "Foreign key '" & Name & "' references invalid column '" & c.ReferencedColumn & "' in referenced table '" & ref.Name & "'.")
            Next
            Dim wanted As String = String.Join(",", Columns.Select(Function(c) c.ReferencedColumn.ToLowerInvariant()).OrderBy(Function(c) c))
            If Not ref.Of("Index").Any(Function(i) (CBool(i.Get("IsUnique")) OrElse CInt(i.Get("IndexKeyType")) <> 0) AndAlso
                                           String.Join(",", i.Kids.Select(Function(c) c.Name.ToLowerInvariant()).OrderBy(Function(c) c)) = wanted) Then
                Throw Failed("Create", "There are no primary or candidate keys in the referenced table '" & ref.Name & "' that match the referencing column list in the foreign key '" & Name & "'.")
            End If
        End Sub

        Public Sub Create() Implements ICreatable.Create
            DoCreate()
        End Sub

        Public Sub Alter() Implements IAlterable.Alter
            DoAlter()
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    Public Class ForeignKeyColumn
        Inherits NamedSmoObject

        Public Sub New(foreignKey As ForeignKey, name As String, referencedColumn As String)
            Init(foreignKey, Nothing, New Object() {"Name", name, "ReferencedColumn", referencedColumn})
        End Sub

        Friend Sub New(foreignKey As ForeignKey, n As Node)
            Init(foreignKey, n, New Object() {})
        End Sub

        Public Property ReferencedColumn As String
            Get
                Return CStr(G("ReferencedColumn"))
            End Get
            Set(value As String)
                P("ReferencedColumn") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Trigger here can only be loaded from the catalog and dropped, and its TextHeader and
    ''' TextBody are read-only. In SMO, a trigger can be constructed on a table, given settable
    ''' text, and created or altered.
    ''' </summary>
    Public Class Trigger
        Inherits NamedSmoObject
        Implements IDroppable

        Friend Sub New(table As Table, n As Node)
            Init(table, n, New Object() {})
        End Sub

        Public ReadOnly Property TextHeader As String
            Get
                Return CStr(G("TextHeader"))
            End Get
        End Property

        Public ReadOnly Property TextBody As String
            Get
                Return CStr(G("TextBody"))
            End Get
        End Property

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

    Public Class SqlAssembly
        Inherits NamedSmoObject
        Implements IDroppable

        Friend Sub New(database As Database, n As Node)
            Init(database, n, New Object() {})
        End Sub

        Public Sub Drop() Implements IDroppable.Drop
            DoDrop()
        End Sub
    End Class

End Namespace
