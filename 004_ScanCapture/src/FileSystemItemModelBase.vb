Imports System.Windows.Media

''' <summary>
''' One row of the file tree: a folder or a file. FileName is the editable name without its
''' extension, Description the document class code chosen for it. A child's FullName follows from
''' its folder's, so only the roots are given theirs.
''' </summary>
Public MustInherit Class FileSystemItemModelBase
    Private _name As String
    Private _fileName As String
    Private _fullName As String
    Private _items As List(Of FileSystemItemModelBase)
    Private _parent As FileSystemItemModelBase

    ''' <summary>
    ''' The first name a file is given also gives its File Name: the text before the first dot, as
    ''' MainWindow resets it.
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            If _fileName Is Nothing AndAlso value IsNot Nothing AndAlso ItemType = "File" Then
                _fileName = value.Split("."c)(0)
            End If
        End Set
    End Property

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            _fileName = value
        End Set
    End Property

    Public Property FullName As String
        Get
            If _fullName Is Nothing AndAlso _parent IsNot Nothing AndAlso _parent.FullName IsNot Nothing Then
                Return System.IO.Path.Combine(_parent.FullName, Name)
            End If
            Return _fullName
        End Get
        Set(value As String)
            _fullName = value
        End Set
    End Property

    Public Property Description As String = String.Empty
    Public Property FileType As String
    Public Property Size As String
    Public Property ModifyDate As Date
    Public Property CreatedOn As Date
    Public Property LastAccessedOn As Date

    Public Property Items As List(Of FileSystemItemModelBase)
        Get
            Return _items
        End Get
        Set(value As List(Of FileSystemItemModelBase))
            _items = value
            If value IsNot Nothing Then
                For Each oChild As FileSystemItemModelBase In value
                    oChild._parent = Me
                Next
            End If
        End Set
    End Property

    Public ReadOnly Property HasChildren As Boolean
        Get
            Return _items IsNot Nothing AndAlso _items.Count > 0
        End Get
    End Property

    Public MustOverride ReadOnly Property Icon As ImageSource
    Public MustOverride ReadOnly Property ItemType As String
End Class
