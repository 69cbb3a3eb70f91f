' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime namespace: only the members the add-in calls.
Namespace Autodesk.AutoCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The status bar's progress meter: a bar in the host's status strip.</summary>
    Public Class ProgressMeter
        Private Limit As Integer = 100
        Private Position As Integer
        Public Sub SetLimit(max As Integer)
            Limit = Math.Max(1, max)
        End Sub
        ''' <summary>
        ''' The message reaches ShowProgress, which does not show it; AutoCAD's meter displays it
        ''' beside the bar.
        ''' </summary>
        Public Sub Start(Optional message As String = "")
            Position = 0
            Host.ShowProgress(message, 0)
        End Sub
        Public Sub MeterProgress()
            Position += 1
            Host.ShowProgress(Nothing, Math.Min(100, Position * 100 \ Limit))
        End Sub
        Public Sub [Stop]()
            Host.ShowProgress("", -1)
        End Sub
    End Class

End Namespace
