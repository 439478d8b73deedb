' A rule chooses what it copies by its file masks ("*.doc | -~*.*") and its folder masks
' ("docs | -docs\temp"): RuleMasks checks and normalises them (Initialize) and decides for each
' file and folder of a scan whether the rule takes it, the last matching mask deciding.
Public Class RuleMasksTests

    Private Shared Function Masks(ByVal DirList As String, ByVal MaskList As String, Optional ByVal DoSubs As Boolean = False) As RuleMasks
        Dim RM As New RuleMasks
        RM.Initialize(DirList, MaskList, DoSubs)
        Return RM
    End Function

    Private Shared Function Takes(ByVal RM As RuleMasks, ByVal FileName As String) As Boolean
        Return RM.TestFileMasks(FileName)
    End Function

    <Fact>
    Public Sub TheLastMatchingFileMaskDecides()
        Dim RM = Masks("", "*.* | -*.tmp | keep.tmp")

        Assert.True(Takes(RM, "Report.DOC"))
        Assert.False(Takes(RM, "work.TMP"))
        Assert.True(Takes(RM, "keep.tmp"))
    End Sub

    <Fact>
    Public Sub AFileNoMaskMatchesIsLeftOut()
        Dim RM = Masks("", "*.doc | *.xls")

        Assert.True(Takes(RM, "a.xls"))
        Assert.False(Takes(RM, "a.txt"))
    End Sub

    <Fact>
    Public Sub AMaskWithoutADotOnlyMatchesNamesWithoutAnExtension()
        Dim RM = Masks("", "readme | data*")

        Assert.Equal("readme. | data*", RM.AllFileMasks)
        Assert.True(Takes(RM, "README"))
        Assert.False(Takes(RM, "readme.txt"))
        Assert.True(Takes(RM, "data.txt"))
        Assert.True(Takes(RM, "database"))
    End Sub

    <Fact>
    Public Sub NamesWithLikeCharactersMatchThemselves()
        Dim RM = Masks("", "report[1].doc | #*.txt")

        Assert.True(Takes(RM, "report[1].doc"))
        Assert.False(Takes(RM, "report1.doc"))
        Assert.True(Takes(RM, "#notes.txt"))
        Assert.False(Takes(RM, "5notes.txt"))
    End Sub

    <Fact>
    Public Sub FileMasksWithPathCharactersOrRepeatedAreRejected()
        Dim RM = Masks("", "*.txt | docs\*.doc | *.TXT | a:b")

        Assert.Equal(1, RM.FileMaskCount)
        Assert.Equal("*.txt", RM.AllFileMasks)
        Assert.Equal("docs\*.doc | *.TXT | a:b", RM.BadFileMasks)
    End Sub

    <Fact>
    Public Sub AllFilesMasksApplyTheRuleToFolders()
        Assert.True(Masks("", "*.*").ApplyRuleToDir)
        Assert.True(Masks("", "*").ApplyRuleToDir)
        Assert.False(Masks("", "*.doc").ApplyRuleToDir)
    End Sub

    <Fact>
    Public Sub FolderMasksAreMadeRelativeToTheRoot()
        Dim RM = Masks("docs | -docs/temp | \work\", "*.*")

        Assert.Equal(3, RM.SubDirCount)
        Assert.Equal("\docs\ | -\docs/temp\ | \work\", RM.AllDirMasks)
    End Sub

    <Fact>
    Public Sub FolderMasksThatLeaveTheRootAreRejected()
        Dim RM = Masks("docs | ..\up | C:\abs | a\\b | docs", "*.*")

        Assert.Equal(1, RM.SubDirCount)
        Assert.Equal("..\up | C:\abs | a\\b | \docs\", RM.BadDirMasks)
    End Sub

    <Fact>
    Public Sub AnEmptyFolderListIsTheRootUnlessAllowed()
        Assert.Equal("\", Masks("", "*.*").AllDirMasks)

        Dim RM As New RuleMasks
        RM.Initialize("", "*.*", False, False, True)
        Assert.Equal(0, RM.SubDirCount)
        Assert.False(RM.MaskIncludesSubfolder("\"))
    End Sub

    <Fact>
    Public Sub SubfoldersAreIncludedOnlyWhenTheRuleDoesSubfolders()
        Dim Flat = Masks("docs", "*.*")
        Assert.True(Flat.MaskIncludesSubfolder("\docs"))
        Assert.False(Flat.MaskIncludesSubfolder("\docs\2024"))

        Dim Deep = Masks("docs | -docs\temp", "*.*", True)
        Assert.True(Deep.MaskIncludesSubfolder("\docs\2024\"))
        Assert.False(Deep.MaskIncludesSubfolder("\docs\temp\old"))
        Assert.False(Deep.MaskIncludesSubfolder("\work"))
        Assert.Equal("\docs\*", Deep.SubDir(1))
        Assert.Equal("-\docs\temp\*", Deep.SubDir(2))
    End Sub

    <Fact>
    Public Sub AFolderAboveAnIncludedFolderIsItsParent()
        Dim RM = Masks("a\b\c | -a\x", "*.doc")
        Dim IsParent As Boolean = False

        ' The rule's file masks do not take folders, so no folder is taken itself; "\a\" is kept
        ' as the way down to "\a\b\c\".
        Assert.False(RM.TestDirMasks("a", IsParent, False, "\"))
        Assert.True(IsParent)

        IsParent = False
        Assert.False(RM.TestDirMasks("x", IsParent, False, "\a\"))
        Assert.False(IsParent)
    End Sub

    <Fact>
    Public Sub AFolderNamedWithLikeCharactersIsAParent()
        Dim RM = Masks("a[1]\b", "*.doc")
        Dim IsParent As Boolean = False

        Assert.False(RM.TestDirMasks("a[1]", IsParent, False, "\"))
        Assert.True(IsParent)
    End Sub

    <Fact>
    Public Sub ASkipRuleMarksNoParents()
        Dim RM = Masks("a\b", "*.*")
        Dim IsParent As Boolean = False

        Assert.False(RM.TestDirMasks("a", IsParent, False, "\"))
        Assert.True(IsParent)

        IsParent = False
        Assert.False(RM.TestDirMasks("a", IsParent, True, "\"))
        Assert.False(IsParent)
    End Sub

    <Fact>
    Public Sub SubfolderMasksBelowAFolderAreFound()
        Dim RM = Masks("a\b | -a\c", "*.*", True)

        Assert.True(RM.AnySubfolderMasks("\a\"))
        Assert.False(RM.AnySubfolderMasks("\z\"))
        Assert.True(RM.AnySubfolderExclusions("\a\"))
        Assert.False(RM.AnySubfolderExclusions("\a\b\"))
    End Sub

End Class
