' Stand-in for the Windows Shell's COM library (Shell32), which is not to be had here.
' Only what ZENSATEC calls: Shell.NameSpace, Folder.Items, FolderItems.Item and Folder.CopyHere.
' As in Windows, a .zip file's NameSpace is the archive itself; the unpacking is handed on to
' System.IO.Compression.

Public Class Shell
    Public Function [NameSpace](vDir As Object) As Folder
        Dim p As String = CStr(vDir)
        If File.Exists(p) OrElse Directory.Exists(p) Then Return New Folder(p)
        Return Nothing
    End Function
End Class

Public Class Folder
    Friend ReadOnly FolderPath As String
    Friend Sub New(p As String)
        FolderPath = p
    End Sub

    Public Function Items() As FolderItems
        Return New FolderItems(FolderPath)
    End Function

    ''' <summary>Unpacks an archive's items, or one item of it, into this folder.</summary>
    Public Sub CopyHere(vItem As Object, Optional vOptions As Object = Nothing)
        Dim entryName As String = ""
        Dim zipPath As String
        If TypeOf vItem Is FolderItem Then
            Dim item As FolderItem = vItem
            zipPath = item.ZipPath : entryName = item.EntryName
        Else
            zipPath = CType(vItem, FolderItems).ZipPath
        End If
        Using zip As ZipArchive = ZipFile.OpenRead(zipPath)
            For Each entry As ZipArchiveEntry In zip.Entries
                Dim target As String = Nothing
                If entryName = "" Then
                    target = Path.Combine(FolderPath, entry.FullName)
                ElseIf entry.FullName = entryName Then
                    target = Path.Combine(FolderPath, entry.Name)
                ElseIf entry.FullName.StartsWith(entryName & "/") Then
                    ' A folder item keeps its own name and what lies below it.
                    target = Path.Combine(FolderPath, entryName.Substring(entryName.LastIndexOf("/") + 1), entry.FullName.Substring(entryName.Length + 1))
                End If
                If target IsNot Nothing AndAlso entry.Name <> "" Then
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                End If
            Next
        End Using
    End Sub
End Class

Public Class FolderItems
    Friend ReadOnly ZipPath As String
    Friend Sub New(p As String)
        ZipPath = p
    End Sub

    ''' <summary>The archive's item at a path such as "docProps\custom.xml", or Nothing.</summary>
    Public Function Item(Optional index As Object = Nothing) As FolderItem
        Dim name As String = Replace(CStr(index), "\", "/").Trim("/"c)
        Using zip As ZipArchive = ZipFile.OpenRead(ZipPath)
            For Each entry As ZipArchiveEntry In zip.Entries
                If entry.FullName.TrimEnd("/"c) = name OrElse entry.FullName.StartsWith(name & "/") Then Return New FolderItem(ZipPath, name)
            Next
        End Using
        Return Nothing
    End Function
End Class

Public Class FolderItem
    Friend ReadOnly ZipPath As String, EntryName As String
    Friend Sub New(zip As String, entry As String)
        ZipPath = zip : EntryName = entry
    End Sub
End Class
