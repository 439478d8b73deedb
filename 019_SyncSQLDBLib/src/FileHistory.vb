Imports ElvaVo.SureSyncEnums
Imports ZendaTec.ActionPath


''' <summary>
''' One sync-history row for one file, held under a relation and a root path. ToString gives a
''' multi-line summary for logging.
''' </summary>
Public Class FileHistory
    ''' <summary>
    ''' Is a unique identifier for a Relation, it has to be unique only in its own table
    ''' </summary>
    Public Property RelationId() As Integer


    ''' <summary>
    ''' GUID according to D format string (with dashes)
    ''' Id of the root path. Each new Entry (File) in the History Table has to be subordinated to a root path.
    ''' </summary>
    Public Property RootPathId As Guid


    ''' <summary>
    ''' Identifies the file that this entry is referring to.
    ''' The combination of RootPathID (Primary Key) and the FileID (Primary Key) identifies the file. 
    ''' </summary>
    Public Property FileId As Long


    ''' <summary>
    ''' Full Path and Name of the File without RootPath
    ''' </summary>
    Public Property FileName As String


    ''' <summary>
    ''' Actions are Equal or Identical "clSame" (3) / "clContent" (1) "clTime" (2). If the file is different in both directions, these columns are not filled in, which is the same as "clIgnore" (0)
    ''' </summary>
    Public Property FileAction As Byte


    ''' <summary>
    ''' Indicates the original action before a manual or automatic resolution took place. It is filled in if file action is not filled in. For instance if “NewFile” occurred in both directions, and one is deleted and the other copied, then it is “clDeleteLeft” (5)/ “clDeleteRight” (6), with original, file actions “clNewFile” (8) / “clIgnore” (0) 
    ''' </summary>
    Public Property OrigFileAction As Byte


    ''' <summary>
    ''' see FileAction
    ''' </summary>
    Public Property DirAction As Byte


    ''' <summary>
    ''' see OrigFileAction
    ''' </summary>
    Public Property OrigDirAction As Byte


    ''' <summary>
    ''' Date & Time of the Modification of the File in Universal Time (UT)
    ''' </summary>
    Public Property ModificationDate As Date


    ''' <summary>
    ''' Date & Time of the Original Modification Date this is used to determine the Data & Time from File-Hash in the Sync moment
    ''' </summary>
    Public Property OrigModDate As Date


    ''' <summary>
    ''' Date & Time when the file was created in Universal Time (UT)
    ''' </summary>
    Public Property CreateDate As Date


    ''' <summary>
    ''' Attribute is set as below: 0x01 = Read Only, 0x02 = Hidden, 0x04 = System, 0x10 = Directory, 0x20 = Archive
    ''' </summary>
    Public Property Attributes As Integer


    ''' <summary>
    ''' Attribute is set as below: 0x01 = Read Only, 0x02 = Hidden, 0x04 = System, 0x10 = Directory, 0x20 = Archive
    ''' </summary>
    Public Property OrigAttr As Integer


    ''' <summary>
    ''' Size of the file in Bytes 
    ''' </summary>
    Public Property FileSize As Long


    ''' <summary>
    ''' see ZendaTec.ActionPath.FileHistoryFlags
    ''' </summary>
    Public Property Flags As Integer


    ''' <summary>
    ''' navigation property
    ''' </summary>
    Public Overridable Property FileAction1 As FileAction

    ''' <summary>
    ''' the 3 fields which build the primary key of FileHistory
    ''' </summary>
    Public ReadOnly Property FileHistoryKeyValue As FileHistoryKey
        Get
            ' A new key is built on every read. FileHistoryKey is a Structure, so the caller gets
            ' a copy, and changing it does not change this entity.
            Dim l_Key As New FileHistoryKey
            l_Key.FileId = FileId
            l_Key.RootPathId = RootPathId
            l_Key.RelationId = RelationId
            Return l_Key
        End Get
    End Property


    ''' <summary>
    ''' The result has four lines. Each line after the first is indented four spaces, so log readers
    ''' can tell where one record ends and the next starts.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim l_String As New System.Text.StringBuilder(2048)
        l_String.AppendFormat("FileHistory RelationId={0:n0}", RelationId)
        l_String.AppendFormat(", RootPathId={0}", RootPathId)
        l_String.AppendFormat(", FileId={0:n0}", FileId)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        l_String.AppendFormat("FileName={0}", FileName)
        ' All three dates print to the millisecond. The format shows no time zone, so the log does
        ' not say whether a value is UTC.
        l_String.AppendFormat(", ModificationDate={0:yyyy-MM-dd HH:mm:ss.fff}", ModificationDate)
        l_String.AppendFormat(", OrigModDate={0:yyyy-MM-dd HH:mm:ss.fff}", OrigModDate)
        l_String.AppendFormat(", CreateDate={0:yyyy-MM-dd HH:mm:ss.fff}", CreateDate)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        ' The Byte action columns are cast to SyncActions so the log shows names. A value that
        ' SyncActions does not define prints as its number.
        l_String.AppendFormat("FileAction={0}", CType(FileAction, SyncActions))
        l_String.AppendFormat(", OrigFileAction={0}", CType(OrigFileAction, SyncActions))
        l_String.AppendFormat(", DirAction={0}", CType(DirAction, SyncActions))
        l_String.AppendFormat(", OrigDirAction={0}", CType(OrigDirAction, SyncActions))

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        l_String.AppendFormat("FileSize={0:n0}", FileSize)
        ' Casting to IO.FileAttributes prints combined bits as a name list. For example, 0x21
        ' prints as "ReadOnly, Archive".
        l_String.AppendFormat(", Attributes={0}", CType(Attributes, IO.FileAttributes))
        l_String.AppendFormat(", OrigAttr={0}", CType(OrigAttr, IO.FileAttributes))
        l_String.AppendFormat(", Flags={0}", CType(Flags, FileHistoryFlags))

        Return l_String.ToString
    End Function

    ''' <summary>
    ''' A value key built from the same three fields as the row. It implements IComparable so keys
    ''' can be sorted.
    ''' </summary>
    Public Structure FileHistoryKey
        Implements IComparable(Of FileHistoryKey)

        ''' <summary>
        ''' Is a unique identifier for a Relation, it has to be unique only in its own table
        ''' </summary>
        Public Property RelationId() As Integer


        ''' <summary>
        ''' GUID according to D format string (with dashes)
        ''' Id of the root path. Each new Entry (File) in the History Table has to be subordinated to a root path.
        ''' </summary>
        Public Property RootPathId As Guid


        ''' <summary>
        ''' Identifies the file that this entry is referring to.
        ''' The combination of RootPathID (Primary Key) and the FileID (Primary Key) identifies the file. 
        ''' </summary>
        Public Property FileId As Long


        ''' <summary>
        ''' Keys sort by RelationId first, then FileId, then RootPathId. This is not the order the
        ''' field comments give for identifying a file. For example, (Relation 1, File 900) sorts
        ''' before (Relation 2, File 5). RootPathId only breaks a tie when both other fields are
        ''' equal. Changing this order changes the order of any sorted key collection.
        ''' </summary>
        Public Function CompareTo(ByVal other As FileHistoryKey) As Integer Implements IComparable(Of FileHistoryKey).CompareTo
            Dim l_Compare As Integer = RelationId.CompareTo(other.RelationId)
            If l_Compare = 0 Then
                l_Compare = FileId.CompareTo(other.FileId)
                If l_Compare = 0 Then
                    l_Compare = RootPathId.CompareTo(other.RootPathId)
                End If
            End If
            Return l_Compare
        End Function
    End Structure ' FileHistoryKey
End Class ' FileHistory
