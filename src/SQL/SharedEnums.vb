Namespace SQL
    ''' <summary>
    ''' The kind of object a progress report, script item or history row is about. History rows
    ''' store the number, so Database and Table keep 1 and 2.
    ''' </summary>
    Public Enum DBEObjectType
        Database = 1
        Table = 2
        Column
        Index
        ForeignKey
        Trigger
        View
        StoredProcedure
        [Function]
        UserDefinedFunction
        Assembly
        Schema
        FileGroup
        DataFile
        SystemConstraint
        Data
        ReferenceData
        Server
        DatabaseBackgroundThread
        ExecuteScripts
        PreDeployScript
        ExceptionReached
        Element
        Help
        Domain
    End Enum

    ''' <summary>
    ''' What a history row records. A deletion is stored as 1.
    ''' </summary>
    Public Enum DBEHistoryType
        Deletion = 1
        Rename = 2
    End Enum

    ''' <summary>
    ''' When a profile script runs: before the databases, after them, or after the tables.
    ''' </summary>
    Public Enum DBEScriptType
        PreDb
        PostDb
        PostTable
    End Enum

    Public Enum DBEDeploymentMergeType
        IgnoreExisiting
        OverwriteExisiting
        InsertOnlyWhenTableIsEmpty
        InsertMergeWithStoredPrimaryKeys
        InsertNotExists
        BulkInsert
    End Enum

    Public Enum DBEDeploymentDataImportType
        SQL
        XML
    End Enum

    Public Enum DBESQLGrowthType
        None = 0
        Percent = 1
        Megabytes = 2
    End Enum

    Public Enum DBEOperationType
        None
    End Enum

    Public Enum IndexOrder
        Ascending
        Descending
    End Enum

    Public Enum AssemblyProcedureNameType
        None
    End Enum
End Namespace
