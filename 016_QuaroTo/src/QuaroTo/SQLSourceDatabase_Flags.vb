Namespace QuaroTo
''' <summary>
''' Flags of a SourceDatabases row of the agent configuration (MELRADEXServerSet sets None on a new row).
''' </summary>
<Flags()>
Public Enum SQLSourceDatabase_Flags As Integer
    None = 0
End Enum
End Namespace
