''' <summary>
''' One image tagging request: which queries to make, and the answers that ImageTagging fills in.
''' </summary>
Public Class ImageDataRequest

    <Flags()>
    Public Enum RequestTypes
        None = 0
        SafeSearch = 1
        Labels = 2
    End Enum

    ''' <summary>Likelihood of a safe-search category; values match the service's own scale.</summary>
    Public Enum Likelihood
        Unknown = 0
        VeryUnlikely = 1
        Unlikely = 2
        Possible = 3
        Likely = 4
        VeryLikely = 5
    End Enum

    Public Class LabelResponse
        Public GoogleId As String
        Public KeywordUpper As String
        Public Locale As String
        Public Score As Single
    End Class

    Public RequestType As RequestTypes
    Public LabelThreshold As Single

    Public Adult As Likelihood
    Public Medical As Likelihood
    Public Racy As Likelihood
    Public Spoof As Likelihood
    Public Violence As Likelihood

    Public LabelResponses As List(Of LabelResponse)

End Class
