''' <summary>
''' This is a data holder class for the properties associated with a 
''' Delete Job request.
''' </summary>
''' <remarks></remarks>
Public Class DeleteJobRequest
    Public Property RelationId As Integer
    Public Property RootPathId As Guid
    Public Property DeleteRootPath As Boolean
    Public Property DeleteJob As Boolean

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(4096)
        ' n0 adds culture-dependent group separators, so 12345 prints as "12,345" under en-US. The
        ' 4096 capacity is only an initial buffer size.
        sb.AppendFormat("DeleteJobRequest RelationId={0:n0}", RelationId)
        sb.AppendFormat(", RootPathId={0}", RootPathId)
        sb.AppendFormat(", DeleteRootPath={0}", DeleteRootPath)
        sb.AppendFormat(", DeleteJob={0}", DeleteJob)
        Return sb.ToString()
    End Function
End Class
