' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace: a drawing's database kept
' in a plain file (a version header as a DWG starts, then one entity a line), with only the
' members the add-in calls.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DwgVersion
        AC1014 = 21
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        Current = 31
        Newest = 31
    End Enum

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices
        ''' <summary>
        ''' A fixed key whatever product runs, unlike AutoCAD, which gives the registry root of the
        ''' installed product and language.
        ''' </summary>
        Public ReadOnly Property RegistryProductRootKey As String = "Software\Autodesk\AutoCAD\R18.0\ACAD-8001:804"
    End Class

    Public Structure ObjectId
        Friend ReadOnly Db As Database
        Friend ReadOnly Handle As Long
        Friend Sub New(db As Database, handle As Long)
            Me.Db = db
            Me.Handle = handle
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property
        ''' <summary>False once the entity has been erased from its drawing.</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Db Is Nothing OrElse Db.Find(Handle) Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not IsErased
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Db Is b.Db AndAlso a.Handle = b.Handle
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & Handle & ")"
        End Function
    End Structure

    Public MustInherit Class DBObject
        Public Property ObjectId As ObjectId
        ''' <summary>The rest of the entity's line in the file, e.g. its points.</summary>
        Public Property Data As String = ""
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Overrides Function ToString() As String
            Return (Me.GetType().Name & " " & Data).Trim
        End Function
    End Class

    Public Class Line
        Inherits Entity
    End Class

    Public Class Circle
        Inherits Entity
    End Class

    Public Class Arc
        Inherits Entity
    End Class

    Public Class Polyline
        Inherits Entity
    End Class

    Public Class DBText
        Inherits Entity
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject
        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)

    Public Class Database
        Friend ReadOnly Entities As New List(Of Entity)
        Private NextHandle As Long = 1
        Public Property OriginalFileVersion As DwgVersion = DwgVersion.Current
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public Event ObjectModified As ObjectEventHandler

        Private Shared ReadOnly Kinds As Type() = {GetType(Line), GetType(Circle), GetType(Arc), GetType(Polyline), GetType(DBText)}
        Private Shared ReadOnly Headers As New Dictionary(Of String, DwgVersion) From {
            {"AC1014", DwgVersion.AC1014}, {"AC1015", DwgVersion.AC1015}, {"AC1018", DwgVersion.AC1018},
            {"AC1021", DwgVersion.AC1021}, {"AC1024", DwgVersion.AC1024}, {"AC1027", DwgVersion.AC1027}}

        ''' <summary>Reads a drawing file: its version header, then a line per entity ("Line 0,0 10,0").</summary>
        Friend Sub Read(path As String)
            Dim lines = IO.File.ReadAllLines(path)
            If lines.Length = 0 OrElse Not Headers.ContainsKey(lines(0).Trim) Then
                Throw New Runtime.Exception("eBadDwgHeader: " & path)
            End If
            OriginalFileVersion = Headers(lines(0).Trim)
            For Each l In lines.Skip(1)
                If l.Trim <> "" Then AddEntity(l.Trim, False)
            Next
        End Sub

        Friend Sub Write(path As String, version As DwgVersion)
            Dim out As New List(Of String) From {version.ToString}
            out.AddRange(Entities.Select(Function(e) (e.GetType.Name & " " & e.Data).Trim))
            IO.File.WriteAllLines(path, out)
            OriginalFileVersion = version
        End Sub

        ''' <summary>Adds an entity from its text, such as "Circle 0,0 5"; raises ObjectModified when asked.</summary>
        Friend Function AddEntity(text As String, notify As Boolean) As Entity
            Dim parts = text.Split(New Char() {" "c}, 2)
            Dim kind = Kinds.FirstOrDefault(Function(t) String.Equals(t.Name, parts(0), StringComparison.OrdinalIgnoreCase))
            If kind Is Nothing Then Throw New Runtime.Exception("eInvalidInput: " & parts(0))
            Dim ent As Entity = Activator.CreateInstance(kind)
            ent.Data = If(parts.Length > 1, parts(1), "")
            ent.ObjectId = New ObjectId(Me, NextHandle)
            NextHandle += 1
            Entities.Add(ent)
            If notify Then RaiseEvent ObjectModified(Me, New ObjectEventArgs(ent))
            Return ent
        End Function

        Friend Function Find(handle As Long) As Entity
            Return Entities.FirstOrDefault(Function(e) e.ObjectId.Handle = handle)
        End Function

        Public Shared Function GetSupportedSaveVersions() As DwgVersion()
            Return CType([Enum].GetValues(GetType(DwgVersion)), DwgVersion()).Distinct.ToArray
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' mode is ignored and the same object comes back for any OpenMode, unlike AutoCAD, where
        ''' only an object opened ForWrite may be modified.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Dim ent = If(id.Db Is Nothing, Nothing, id.Db.Find(id.Handle))
            If ent Is Nothing Then Throw New Runtime.Exception("eWasErased")
            Return ent
        End Function
        ''' <summary>
        ''' Commit, Abort and Dispose do nothing here, so changes made through a transaction are
        ''' never rolled back, unlike AutoCAD, where Abort or disposing without Commit undoes them.
        ''' </summary>
        Public Sub Commit()
        End Sub
        Public Sub Abort()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The layouts of the active drawing: Model, then Layout1, Layout2.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return New LayoutManager
            End Get
        End Property
        Private ReadOnly Property Doc As ApplicationServices.AcadDocumentObject
            Get
                Return ApplicationServices.Application.DocumentManager.MdiActiveDocument.AcadDocument
            End Get
        End Property
        Public ReadOnly Property LayoutCount As Integer
            Get
                Return Doc.Layouts.Count
            End Get
        End Property
        Public Property CurrentLayout As String
            Get
                Return Doc.ActiveLayout.Name
            End Get
            Set(value As String)
                Doc.ActiveLayout = Doc.Layouts.First(Function(l) String.Equals(l.Name, value, StringComparison.OrdinalIgnoreCase))
                Host.WriteLine("当前布局: " & Doc.ActiveLayout.Name)
            End Set
        End Property
    End Class

End Namespace
