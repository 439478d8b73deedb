''' <summary>
''' Names the desktop imports from the SQL library (SPISqlLib.cSISSQLDBRel). FileActionNVPair holds
''' message ids read with SPI_Msg; their texts and numbers are not in the tree, so a member reads
''' through SPI_Msg's "Undefined Msg" path.
''' </summary>
Public Class cSISSQLDBRel
    Public Enum FileActionNVPair
        FindScriptFile
    End Enum
End Class
