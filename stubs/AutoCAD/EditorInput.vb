' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput namespace: the editor of a drawing, its
' command-line messages and its pick-first selection.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' Error and Cancel share one value here, so they cannot be told apart, unlike AutoCAD, where
    ''' they are distinct statuses.
    ''' </summary>
    Public Enum PromptStatus
        [Error] = -5002
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable(Of SelectedObject)
        Private ReadOnly Ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.Ids = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(Ids(index))
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return CType(Ids.Clone, ObjectId())
        End Function
        Public Function GetEnumerator() As IEnumerator(Of SelectedObject) Implements IEnumerable(Of SelectedObject).GetEnumerator
            Return Ids.Select(Function(i) New SelectedObject(i)).GetEnumerator
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(ids As ObjectId())
            If ids.Length = 0 Then
                Status = PromptStatus.Error
            Else
                Status = PromptStatus.OK
                Value = New SelectionSet(ids)
            End If
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly Doc As ApplicationServices.Document
        Friend Selection As ObjectId() = {}

        Friend Sub New(doc As ApplicationServices.Document)
            Me.Doc = doc
        End Sub

        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return Doc
            End Get
        End Property

        Public Sub WriteMessage(message As String, ParamArray args As Object())
            Host.Write(If(args.Length = 0, message, String.Format(message, args)))
        End Sub

        ''' <summary>The pick-first set: the selected entities that still stand in the drawing.</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult(Selection.Where(Function(i) Not i.IsErased).ToArray)
        End Function

        Public Sub SetImpliedSelection(ids As ObjectId())
            Selection = ids.Where(Function(i) i.Db Is Doc.Database AndAlso Not i.IsErased).ToArray
            Doc.RaiseSelectionChanged()
        End Sub

        Public Sub UpdateScreen()
            Host.RefreshDrawing()
        End Sub

        Public Sub Regen()
            Host.RefreshDrawing()
        End Sub
    End Class

End Namespace
