' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices namespace: the application, its
' collection of drawings on disk and their documents, with only the members the add-in calls.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs
        Public ReadOnly Property FileName As String
        Public Sub New(fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property GlobalCommandName As String
        Public Sub New(name As String)
            GlobalCommandName = name
        End Sub
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)
    Public Delegate Sub DocumentDestroyedEventHandler(sender As Object, e As DocumentDestroyedEventArgs)
    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        ''' <summary>The release: 18.0, AutoCAD 2010.</summary>
        Public Shared Property Version As New Version(18, 0)
        Public Shared ReadOnly Property StatusBar As New Windows.StatusBar
        Public Shared Event QuitWillStart As EventHandler

        Public Shared ReadOnly Property MainWindow As Windows.Window
            Get
                Return New Windows.Window(Host.Window)
            End Get
        End Property

        ''' <summary>CPROFILE is the default value of the Profiles key, as AutoCAD keeps it.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            ' Only CPROFILE and DWGNAME are answered here, and any other name throws
            ' eInvalidInput, unlike AutoCAD, which returns the value of each of its system
            ' variables.
            Select Case UCase(name)
                Case "CPROFILE"
                    Return Host.CurrentProfile
                Case "DWGNAME"
                    Return IO.Path.GetFileName(DocumentManager.MdiActiveDocument.Name)
            End Select
            Throw New Runtime.Exception("eInvalidInput: " & name)
        End Function

        Public Shared Sub ShowModelessDialog(form As Form)
            form.Show(Host.Window)
        End Sub

        ''' <summary>Raises QuitWillStart, closes every drawing and ends the host.</summary>
        Public Shared Sub Quit()
            RaiseEvent QuitWillStart(Nothing, EventArgs.Empty)
            For Each d In DocumentManager.ToList
                d.CloseAndDiscard()
            Next
            Host.Close()
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Private ReadOnly Docs As New List(Of Document)
        Private Active As Document
        Private NewCount As Integer

        Public Event DocumentCreateStarted As DocumentCollectionEventHandler
        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentActivated As DocumentCollectionEventHandler
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentDestroyed As DocumentDestroyedEventHandler

        Public ReadOnly Property Count As Integer
            Get
                Return Docs.Count
            End Get
        End Property

        Public Property MdiActiveDocument As Document
            Get
                Return Active
            End Get
            Set(value As Document)
                If value Is Active OrElse Not Docs.Contains(value) Then Exit Property
                Active = value
                Host.RefreshDrawing()
                RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
            End Set
        End Property

        ''' <summary>
        ''' forReadOnly is ignored in this stub, so the drawing opens writable, unlike AutoCAD,
        ''' which opens it read-only when asked.
        ''' </summary>
        Public Function Open(fileName As String, Optional forReadOnly As Boolean = False) As Document
            Dim full = IO.Path.GetFullPath(fileName)
            Dim same = Docs.FirstOrDefault(Function(d) d.Name = full)
            If same IsNot Nothing Then
                MdiActiveDocument = same
                Return same
            End If
            If Not IO.File.Exists(full) Then Throw New Runtime.Exception("eFileNotFound: " & full)
            Dim doc As New Document(full)
            RaiseEvent DocumentCreateStarted(Me, New DocumentCollectionEventArgs(doc))
            doc.Database.Read(full)
            Return Start(doc)
        End Function

        ''' <summary>A new drawing from a template (its entities, when the template file exists), named DrawingN.dwg with no path.</summary>
        Public Function Add(templateFileName As String) As Document
            Dim doc As New Document("")
            RaiseEvent DocumentCreateStarted(Me, New DocumentCollectionEventArgs(doc))
            NewCount += 1
            doc.Rename("Drawing" & NewCount & ".dwg")
            If templateFileName <> "" AndAlso IO.File.Exists(templateFileName) Then doc.Database.Read(templateFileName)
            Return Start(doc)
        End Function

        Private Function Start(doc As Document) As Document
            Docs.Add(doc)
            Host.ParentDocWindow(doc, True)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(doc))
            MdiActiveDocument = doc
            Return doc
        End Function

        ''' <summary>A drawing closes as the active one: DocumentDestroyed comes before the next is activated,
        ''' while the drawing is still counted (Count is 1 there when the last one closes).</summary>
        Friend Sub Close(doc As Document)
            If Not Docs.Contains(doc) Then Exit Sub
            MdiActiveDocument = doc
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(doc))
            Host.ParentDocWindow(doc, False)
            Active = Nothing
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs(doc.Name))
            Docs.Remove(doc)
            If Docs.Count > 0 Then MdiActiveDocument = Docs(Docs.Count - 1) Else Host.RefreshDrawing()
        End Sub

        Public Sub CopyTo(array As Document(), index As Integer)
            Docs.CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return Docs.ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Dispose does nothing here, so no lock is ever held, unlike AutoCAD, where LockDocument takes
    ''' a document lock that Dispose releases.
    ''' </summary>
    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Private FileName As String
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As Editor
        Public ReadOnly Property AcadDocument As AcadDocumentObject
        Public ReadOnly Property Window As Windows.Window
        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event ImpliedSelectionChanged As EventHandler

        Friend Sub New(name As String)
            FileName = name
            Editor = New Editor(Me)
            AcadDocument = New AcadDocumentObject(Me)
            Window = New Windows.Window(New Control With {.Tag = Me})
            AddHandler Database.ObjectModified, Sub() AcadDocument.Saved = False
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return FileName
            End Get
        End Property

        ''' <summary>The database while the drawing is open; Nothing once it is closed.</summary>
        Public Function TryGetDatabase() As Database
            Return If(Application.DocumentManager.Contains(Me), Database, Nothing)
        End Function

        Friend Sub Rename(name As String)
            FileName = name
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        Public Sub CloseAndSave(fileName As String)
            AcadDocument.SaveAs(fileName)
            Application.DocumentManager.Close(Me)
        End Sub

        Public Sub CloseAndDiscard()
            Application.DocumentManager.Close(Me)
        End Sub

        ''' <summary>Runs the text on this drawing's command line once the host is idle, as AutoCAD does.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' activate, wrapUpInactiveDoc and echoCommand are ignored here; in AutoCAD they
            ' control whether the document is activated, how an inactive document's command is
            ' handled and whether the command is echoed.
            Host.Queue(Me, command)
        End Sub

        ''' <summary>A plain picture of the drawing: its name and its entities.</summary>
        Public Function CapturePreviewImage(width As UInteger, height As UInteger) As Bitmap
            Dim bmp As New Bitmap(CInt(width), CInt(height))
            Using g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 8)
                g.Clear(Color.Black)
                g.DrawString(IO.Path.GetFileName(Name) & vbLf & String.Join(vbLf, Database.Entities.Select(Function(e) e.GetType.Name)), f, Brushes.White, 2, 2)
            End Using
            Return bmp
        End Function

        Friend Sub RaiseCommand(name As String, ended As Boolean)
            If ended Then
                RaiseEvent CommandEnded(Me, New CommandEventArgs(name))
            Else
                RaiseEvent CommandWillStart(Me, New CommandEventArgs(name))
            End If
        End Sub

        Friend Sub RaiseSelectionChanged()
            Host.RefreshDrawing()
            RaiseEvent ImpliedSelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A layout of the drawing, as the COM object model names it.</summary>
    Public Class AcadLayout
        Public ReadOnly Property Name As String
        Public ReadOnly Property TabOrder As Integer
        Friend Sub New(name As String, order As Integer)
            Me.Name = name
            TabOrder = order
        End Sub
    End Class

    ''' <summary>The drawing's COM-style object, which the add-in reaches late-bound.</summary>
    Public Class AcadDocumentObject
        Private ReadOnly Doc As Document
        Public Property Saved As Boolean = True
        Public ReadOnly Property Layouts As New List(Of AcadLayout) From {New AcadLayout("Model", 0), New AcadLayout("Layout1", 1), New AcadLayout("Layout2", 2)}
        Public Property ActiveLayout As AcadLayout

        Friend Sub New(doc As Document)
            Me.Doc = doc
            ActiveLayout = Layouts(0)
        End Sub

        ''' <summary>Saves to the drawing's file; a new drawing is saved in the working folder.</summary>
        Public Sub Save()
            SaveAs(If(Doc.Name.Contains(IO.Path.DirectorySeparatorChar), Doc.Name, IO.Path.GetFullPath(Doc.Name)))
        End Sub

        Public Sub SaveAs(fileName As String, Optional version As Object = Nothing)
            Dim ver As DwgVersion = If(version Is Nothing, If(IO.File.Exists(Doc.Name), Doc.Database.OriginalFileVersion, DwgVersion.Current), CType(version, DwgVersion))
            Doc.Database.Write(IO.Path.GetFullPath(fileName), ver)
            Doc.Rename(IO.Path.GetFullPath(fileName))
            Saved = True
        End Sub
    End Class

End Namespace
