Namespace My.Resources
    ''' <summary>
    ''' The project's text resources (embedded files under Model/).
    ''' </summary>
    Friend Module Resources
        ''' <summary>SQL run after a new database's tables are made.</summary>
        Friend ReadOnly Property DBInitialize As String
            Get
                Using Reader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("SyncSQLDBLib.DBInitialize.sql"))
                    ' ExecuteSQLScript splits on Environment.NewLine.
                    Return Reader.ReadToEnd.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)
                End Using
            End Get
        End Property
    End Module
End Namespace
