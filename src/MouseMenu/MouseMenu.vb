' Holds the data for a per-entity popup menu. A MouseMenuClass names the entity kind it belongs to
' and keeps an ordered list of CMDClass entries. Each entry carries a command name, an optional
' icon path and an optional info message.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports Autodesk.AutoCAD.EditorInput

Namespace MouseMenu
Public Class MouseMenuClass
    Private Items1 As New List(Of CMDClass)
    ''' <summary>
    ''' Indexed access reads or replaces an entry in place; an index outside 0 to Count - 1 throws
    ''' from the underlying List.
    ''' </summary>
    Public Property Items(ByVal Index As Integer) As CMDClass
        Get
            Return Items1(Index)
        End Get
        Set(ByVal value As CMDClass)
            Items1(Index) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list rather than a copy, so callers add or remove entries directly through
    ''' it.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of CMDClass)
        Get
            Return Items1
        End Get
    End Property

    Private EntityName1 As String
    Public Property EntityName() As String
        Get
            Return EntityName1
        End Get
        Set(ByVal value As String)
            EntityName1 = value
        End Set
    End Property

    Public Sub New(ByVal EntityName As String)
        Me.EntityName1 = EntityName
    End Sub

End Class

Public Class CMDClass
    Private IconPath1 As String
    Public Property IconPath() As String
        Get
            Return IconPath1
        End Get
        Set(ByVal value As String)
            IconPath1 = value
        End Set
    End Property

    Private InfoMessage1 As String
    Public Property InfoMessage() As String
        Get
            Return InfoMessage1
        End Get
        Set(ByVal value As String)
            InfoMessage1 = value
        End Set
    End Property

    Private CMDName1 As String
    Public Property CMDName() As String
        Get
            Return CMDName1
        End Get
        Set(ByVal value As String)
            CMDName1 = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' An omitted icon path or message stays Nothing.
    ''' </summary>
    Public Sub New(ByVal CMDName As String, Optional ByVal IcoPath As String = Nothing, _
                   Optional ByVal InfoMsg As String = Nothing)
        Me.CMDName1 = CMDName
        Me.IconPath1 = IcoPath
        Me.InfoMessage1 = InfoMsg
    End Sub

    ''' <summary>
    ''' Overwrites all three values from another entry, so the target keeps its identity in any list
    ''' that already holds it.
    ''' </summary>
    Friend Sub CopyFrom(ByVal CMD As CMDClass)
        Me.CMDName = CMD.CMDName
        Me.IconPath = CMD.IconPath
        Me.InfoMessage = CMD.InfoMessage
    End Sub
End Class
End Namespace
