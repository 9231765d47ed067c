' Keeps a typed list of download entries, each with a URL, a file name taken from that URL, and a
' target folder. The collection wraps CollectionBase's list, so callers add, remove, find and
' index entries as http_downloaderItem. Adding by URL builds the entry for the caller.
Imports System
Imports System.IO
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class http_collection
    Inherits System.Collections.CollectionBase

    Public Function Add(Item As http_downloaderItem) As Integer
        Return MyBase.List.Add(Item)
    End Function

    Public Function Add(DownloadURL As String) As Integer
        ' The initializer runs the DownloadURL setter, so the new entry's Filename is set too.
        Return MyBase.List.Add(New http_downloaderItem() With { _
         .DownloadURL = DownloadURL _
        })
    End Function

    Public Sub Remove(Item As http_downloaderItem)
        MyBase.List.Remove(Item)
    End Sub

    Public Function IndexOf(Item As http_downloaderItem) As Integer
        Return MyBase.List.IndexOf(Item)
    End Function

    Default Public Property Items(Index As Integer) As http_downloaderItem
        Get
            Return DirectCast(MyBase.List(Index), http_downloaderItem)
        End Get
        Set
            MyBase.List(Index) = value
        End Set
    End Property
End Class
<ToolboxItem(False), DesignTimeVisible(False), DefaultProperty("Header")> _
Public Class http_downloaderItem
    Inherits System.ComponentModel.Component

    Private _downloadUrl As String
    Private _filename As String
    Private _folder As String
    Public Property DownloadURL() As String
        Get
            Return _downloadUrl
        End Get
        Set
            _downloadUrl = value
            _filename = System.IO.Path.GetFileName(value)
        End Set
    End Property
    ''' <summary>
    ''' Read-only, so it only changes when DownloadURL is set.
    ''' </summary>
    Public ReadOnly Property Filename() As String
        Get
            Return _filename
        End Get
    End Property
    ''' <summary>
    ''' The attribute text says a blank folder means the application folder; the setter stores the
    ''' value as given.
    ''' </summary>
    <Category("Folder to save file to blank for application folder"), Description("Folder to save file to blank for application folder")> _
    Public Property Folder() As String
        Get
            Return _folder
        End Get
        Set
            _folder = value
        End Set
    End Property
End Class
