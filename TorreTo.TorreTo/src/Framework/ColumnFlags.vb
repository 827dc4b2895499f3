Namespace Global.TorreTo.Data

    ''' <summary>
    ''' Flags of a schema row in a <see cref="QueryBuilder"/>. A row with no flags is read, inserted and
    ''' updated. The key row (property "ID", or any of PrimaryKey, Identity and Key) is always read,
    ''' inserted and used in the WHERE of loads, updates and deletes, but never updated. Otherwise
    ''' LoadQuery and Calculated rows are only read, Insert rows only inserted, Update rows only updated,
    ''' AlwaysRead rows only filled from a column another row reads, and the rest is metadata.
    ''' </summary>
    <Flags()> _
    Public Enum ColumnFlags As Integer
        PrimaryKey = 1
        Identity = 2
        Key = 4
        NotNull = 8
        [ReadOnly] = 16
        ReadOnlyField = 16
        Insert = 32
        Insertable = 32
        IsInsertable = 32
        ForceInsert = 32
        Update = 64
        UpdateField = 64
        IsUpdateable = 64
        ForceUpdate = 64
        LoadQuery = 128
        IsView = 128
        Searchable = 256
        IsSearchable = 256
        DisplayList = 512
        Filterable = 1024
        SerializeField = 2048
        NeverUpdate = 4096
        Calculated = 8192
        AlwaysRead = 16384
        FullKey = PrimaryKey Or Identity Or Key Or Insert
        All = 32767
    End Enum

End Namespace
