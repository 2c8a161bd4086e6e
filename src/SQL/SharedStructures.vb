' Declares plain value types that carry scripting, field, child-table and deployment data within
' the SQL engine, plus the payload for progress events. Being structures, they are copied on
' assignment and when passed ByVal, so changing a copy leaves the original untouched. Only
' ObjectReference is a class reference, so copies of a DBEScriptItem still point at the same Smo
' object. No structure has a constructor, so fields start at zero, False or Nothing until set.
Imports Microsoft.SqlServer.Management.Smo
Imports System.ComponentModel

Namespace SQL
    ''' <summary>
    ''' An unset Integer field is 0, so an item with no owner carries OwnerPK 0 unless whoever fills
    ''' it sets another value.
    ''' </summary>
    Public Structure DBEScriptItem
        'The object type being scripted...
        Public ObjectType As DBEObjectType
        'The Primary Key of the object being scripted...
        Public PrimaryKey As Integer
        'The Primary Key of the owner object (if any)
        Public OwnerPK As Integer
        'Object Name...
        Public Name As String
        'Object OldName...
        Public OldName As String
        'The operation(s) to be performed...
        Public Operation As DBEOperationType
        'A direct reference to the Smo Object representing the object above
        Public ObjectReference As SmoObjectBase
    End Structure

    ''' <summary>
    ''' Friend, so only code in this assembly can use it; Size, Precision and Scale are separate
    ''' integers, and nothing here ties them to DataType.
    ''' </summary>
    Friend Structure DBEFieldInfo
        Public Name As String
        Public DataType As SqlDbType
        Public Size As Integer
        Public Precision As Integer
        Public Scale As Integer
        Public IsPrimaryKey As Boolean
    End Structure

    ''' <summary>
    ''' NameAndSchema is its own field, not computed from Name, so whoever fills the structure must
    ''' keep the two in step.
    ''' </summary>
    Friend Structure DBEChildTableInfo
        Public Name As String
        Public NameAndSchema As String
        Public PrimaryKey As Integer
        Public ParentPK As Integer
        Public ChildLevel As Integer
        Public IfExistsFieldPk As Integer
    End Structure

    Public Structure DeployDataInfo
        Public Description As String
        Public Name As String
        Public PrimaryKey As Integer
        Public MergeType As DBEDeploymentMergeType
    End Structure

    ''' <summary>
    ''' ProgressPercent is not clamped here, so keeping it within 0 to 100 is up to whoever raises
    ''' the event.
    ''' </summary>
    Public Structure SQLManagerEventArgs
        <Description("The title of the current action being performed.")>
        Public Title As String
        <Description("Message associated with the title.  This is a more detailed explanation that the " &
                      "title and gives a more descriptive account of what is going on.")>
        Public Message As String
        <Description("The current progress in percentage.  Value is between 0 and 100.")>
        Public ProgressPercent As Integer
        <Description("Indicates the type of object represented by the current progress update event.  " &
                      "For example: table, field, database, etc.")>
        Public ObjectType As DBEObjectType
        <Description("This gives detail about an error.  If an error occurs, this will contain the " &
                      "exception information as a formatted string.  Already includes the carriage returns " &
                      "and line feeds needed to be properly displayed.")>
        Public Detail As String
        <Description("Indicates if the progress update is for verbose purposes.  This is used to give " &
                      "additional information to the end-user.  For example, this property will be True when " &
                      "a new field is created, which would provide an entry for every field created.  The " &
                      "creation of a new table, on the other hand, would be False since this is not going to " &
                      "generate as many items.")>
        Public IsVerbose As Boolean
    End Structure

End Namespace
