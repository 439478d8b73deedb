''' <summary>
''' Plain property holder for a serial, license text, flags, and alter date and user, with no
''' behavior.
''' </summary>
Public Class License
  Public Property Serial As String
  Public Property License1 As String
  Public Property Flags As Integer
  Public Property AlterDate As Date
  Public Property AlterUser As String
End Class
