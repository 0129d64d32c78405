Option Strict Off
Option Explicit On

''' <summary>
''' A folder of the chart-template tree, or a template file in it: the folder's items are its sub-folders and its
''' template files (name without extension), folders first, each sorted by name.
''' </summary>
Public Class CDirectoryTree

    Private msName As String
    Private msPath As String
    Private mbIsDirectory As Boolean
    Private moParent As CDirectoryTree
    Private ReadOnly mcolItems As New List(Of CDirectoryTree)

    ''' <summary>The tree of sPath's folders and sExtension files (the root's Name is the folder's).</summary>
    Public Sub New(ByVal sPath As String, ByVal sExtension As String)
        Me.New(sPath, sExtension, Nothing)
    End Sub

    Private Sub New(ByVal sPath As String, ByVal sExtension As String, ByVal oParent As CDirectoryTree)
        msPath = sPath
        moParent = oParent
        mbIsDirectory = System.IO.Directory.Exists(sPath)
        msName = IIf(mbIsDirectory, System.IO.Path.GetFileName(sPath.TrimEnd("\"c, "/"c)), System.IO.Path.GetFileNameWithoutExtension(sPath))
        If Not mbIsDirectory Then Exit Sub
        Dim asFolders() As String = System.IO.Directory.GetDirectories(sPath)
        Dim asFiles() As String = System.IO.Directory.GetFiles(sPath, "*" & sExtension)
        Array.Sort(asFolders, StringComparer.OrdinalIgnoreCase)
        Array.Sort(asFiles, StringComparer.OrdinalIgnoreCase)
        For Each sFolder As String In asFolders
            mcolItems.Add(New CDirectoryTree(sFolder, sExtension, Me))
        Next sFolder
        For Each sFile As String In asFiles
            mcolItems.Add(New CDirectoryTree(sFile, sExtension, Me))
        Next sFile
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    ''' <summary>The folder's or the file's full path.</summary>
    Public ReadOnly Property Path() As String
        Get
            Return msPath
        End Get
    End Property

    Public ReadOnly Property IsDirectory() As Boolean
        Get
            Return mbIsDirectory
        End Get
    End Property

    ''' <summary>The folder that holds this item (Nothing for the root).</summary>
    Public ReadOnly Property Parent() As CDirectoryTree
        Get
            Return moParent
        End Get
    End Property

    Public ReadOnly Property NumItems() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CDirectoryTree
        Get
            Return mcolItems(nIndex)
        End Get
    End Property

    ''' <summary>The template file named sName anywhere under this folder, or Nothing.</summary>
    Public Function Find(ByVal sName As String) As CDirectoryTree
        For Each oItem As CDirectoryTree In mcolItems
            If oItem.IsDirectory Then
                Dim oFound As CDirectoryTree = oItem.Find(sName)
                If Not oFound Is Nothing Then Return oFound
            ElseIf StrComp(oItem.Name, sName, CompareMethod.Text) = 0 Then
                Return oItem
            End If
        Next oItem
        Return Nothing
    End Function

End Class
