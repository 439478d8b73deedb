Imports ZendaTec

' A forced SQL restore maps each file of the backup (source) to the file it is restored to
' (destination); SQLRestoreFileMap holds one such pair and takes the user's edit of the
' destination file name. (A name that does change goes through TreeObjectItem.OnPropertyChanged,
' whose error path reads the desktop's Globals, a module Mono cannot load without WPF: that path is
' not run here.)
Public Class SQLRestoreFileMapTests

    Private Shared Function MapOf(Source As SqlFileItem, Dest As SqlFileItem) As SQLRestoreFileMap
        Return New SQLRestoreFileMap With {.SourceFileItem = Source, .DestFileItem = Dest}
    End Function

    <Fact>
    Public Sub TheSameNameInOtherCaseOrWithBlanksChangesNothing()
        Dim Dest As New SqlFileItem With {.FileName = "D:\Data\Sales.mdf"}
        Dim Map = MapOf(New SqlFileItem With {.FileName = "C:\Data\Sales.mdf"}, Dest)
        Dim Raised As New List(Of String)
        AddHandler Map.PropertyChanged, Sub(s, e) Raised.Add(e.PropertyName)

        Map.DestinationFileName = " d:\DATA\sales.MDF "

        Assert.Equal("D:\Data\Sales.mdf", Dest.FileName)
        Assert.Equal(CInt(TreeObjectItem.DBObjectStates.Unchanged), Dest.State)
        Assert.Empty(Raised)
    End Sub

    <Fact>
    Public Sub WithoutADestinationTheNameIsEmptyAndAnEditIsDropped()
        Dim Map = MapOf(New SqlFileItem With {.FileName = "C:\Data\Sales.mdf"}, Nothing)

        Map.DestinationFileName = "E:\Restore\Sales.mdf"

        Assert.Equal("", Map.DestinationFileName)
    End Sub

    <Fact>
    Public Sub TheSourceFileGivesTheLogicalNameTheSourceNameAndTheFileType()
        Dim Map = MapOf(New SqlFileItem With {.LogicalName = "Sales_log", .FileName = "C:\Data\Sales_log.ldf", .IsLogFile = True}, Nothing)
        Assert.Equal("Sales_log", Map.LogicalFileName)
        Assert.Equal("C:\Data\Sales_log.ldf", Map.SourceFileName)
        Assert.Equal("Log", Map.FileType)

        Dim DataMap = MapOf(New SqlFileItem With {.LogicalName = "Sales", .FileName = "C:\Data\Sales.mdf"}, Nothing)
        Assert.Equal("Data", DataMap.FileType)
    End Sub

    <Fact>
    Public Sub AnEmptyMapHasNoNamesAndCountsAsData()
        Dim Map As New SQLRestoreFileMap
        Assert.Equal("", Map.LogicalFileName)
        Assert.Equal("", Map.SourceFileName)
        Assert.Equal("", Map.DestinationFileName)
        Assert.Equal("Data", Map.FileType)
    End Sub
End Class
