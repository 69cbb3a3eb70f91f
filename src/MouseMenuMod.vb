' Decides which popup mouse menu to show for the current pickfirst selection. SelectChange turns
' the selection into a key: an entity type name listed in MM_Keys, "Other", or "SoMany" for mixed
' types. It then reuses or creates a MouseMenuWindow for that key in the MMWindow cache and shows
' it through ReShow, first hiding whichever window CurrentMM held before. The public module fields
' hold the shared settings and state that SelectChange reads and updates.
Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports AutoCAD_DuoTab.MouseMenu

Module MouseMenuMod
#Region " Variables "

    Public UseMM As Boolean

    Public MMS As MouseMenuSettting = Nothing
    Public MMPos As Byte = 2
    Public MM_Max As Byte = 9
    Public MM_CPos As Byte = 1
    Public MM_Op As Byte = 80
    Public MM_Dis As Byte = 50
    Public MM_Ani As Boolean = True
    Public MM_Keys As New List(Of String)

    ''' <summary>
    ''' Caches one MouseMenuWindow per key, so each menu is built once and reused on later
    ''' selections.
    ''' </summary>
    Public MMWindow As New Hashtable
    ''' <summary>
    ''' Holds the window last shown, or Nothing when no menu is active. When it is Nothing, the
    ''' inner Try blocks swallow the failed Key access and carry on to the cache lookup.
    ''' </summary>
    Public CurrentMM As MouseMenuWindow = Nothing
    Public LastPoint As New Drawing.Point

#End Region

    ''' <summary>
    ''' The signature matches an event handler, and AtMouse is passed on to ReShow. The outer Catch
    ''' swallows any error raised anywhere in the method.
    ''' </summary>
    Public Sub SelectChange(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal AtMouse As Boolean = True)
        If UseMM = False Then Exit Sub
        Try
            Dim Doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = Doc.Database

            ' SelectImplied returns the pickfirst set; any status other than OK skips straight to
            ' hiding the current menu at the end.
            Dim PR As PromptSelectionResult = Doc.Editor.SelectImplied()
            If PR.Status = PromptStatus.OK Then
                ' Objects are opened ForRead only to learn their runtime type name; each Exit Sub
                ' inside the Using still disposes the transaction.
                Using T As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
                    Dim EntName As String
                    If PR.Value.Count = 1 Then
                        Dim Id As ObjectId = PR.Value(0).ObjectId
                        Dim EntType As String = T.GetObject(Id, OpenMode.ForRead).GetType.Name
                        ' The match ignores case, so a key listed as "line" still matches the type
                        ' name Line. Unlisted types fall back to the shared "Other" menu.
                        If MM_Keys.Contains(EntType, StringComparer.OrdinalIgnoreCase) Then
                            EntName = EntType
                        Else
                            EntName = "Other"
                        End If
                        Try
                            ' If the key matches the current menu, it is reshown only when hidden
                            ' and the method stops; otherwise the old menu is hidden before
                            ' switching.
                            If CurrentMM.Key = EntName Then
                                If Not CurrentMM.Visible Then
                                    CurrentMM.ReShow(Com.TP, AtMouse)
                                End If
                                Exit Sub
                            Else
                                CurrentMM.Hide()
                            End If
                        Catch ex As Exception

                        End Try

                        If MMWindow.ContainsKey(EntName) Then
                            CurrentMM = MMWindow.Item(EntName)
                            CurrentMM.ReShow(Com.TP, AtMouse)
                            Exit Sub
                        Else
                            MMWindow.Add(EntName, New MouseMenuWindow(EntName))
                            CurrentMM = MMWindow.Item(EntName)
                            CurrentMM.ReShow(Com.TP, AtMouse)
                            Exit Sub
                        End If

                    Else

                        Dim Id As ObjectId = PR.Value(0).ObjectId
                        Dim k As String = T.GetObject(Id, OpenMode.ForRead).GetType.Name
                        ' Compares each later entity's type name with the first, and the first
                        ' mismatch selects the mixed-selection key. For example, Line, Line,
                        ' Circle mismatches at I = 2. "SoMany" is used as it is, without the
                        ' MM_Keys check.
                        For I As Integer = 1 To PR.Value.Count - 1
                            Id = PR.Value(I).ObjectId
                            If T.GetObject(Id, OpenMode.ForRead).GetType.Name <> k Then
                                k = "SoMany"
                                Try
                                    If CurrentMM.Key = k Then
                                        If Not CurrentMM.Visible Then
                                            CurrentMM.ReShow(Com.TP, AtMouse)
                                        End If
                                        Exit Sub
                                    Else
                                        CurrentMM.Hide()
                                    End If
                                Catch ex As Exception

                                End Try

                                If MMWindow.ContainsKey(k) Then
                                    CurrentMM = MMWindow.Item(k)
                                    CurrentMM.ReShow(Com.TP, AtMouse)
                                    Exit Sub
                                Else
                                    MMWindow.Add(k, New MouseMenuWindow(k))
                                    CurrentMM = MMWindow.Item(k)
                                    CurrentMM.ReShow(Com.TP, AtMouse)
                                    Exit Sub
                                End If

                            End If
                        Next

                        ' All entities share one type here. For example, three Circles give k =
                        ' "Circle", which gets its own menu only if listed in MM_Keys.
                        If MM_Keys.Contains(k, StringComparer.OrdinalIgnoreCase) Then
                            EntName = k
                        Else
                            EntName = "Other"
                        End If

                        Try
                            If CurrentMM.Key = EntName Then
                                If Not CurrentMM.Visible Then
                                    CurrentMM.ReShow(Com.TP, AtMouse)
                                End If
                                Exit Sub
                            Else
                                CurrentMM.Hide()
                            End If
                        Catch ex As Exception

                        End Try

                        If MMWindow.ContainsKey(EntName) Then
                            CurrentMM = MMWindow.Item(EntName)
                            CurrentMM.ReShow(Com.TP, AtMouse)
                        Else
                            MMWindow.Add(EntName, New MouseMenuWindow(EntName))
                            CurrentMM = MMWindow.Item(EntName)
                            CurrentMM.ReShow(Com.TP, AtMouse)
                        End If
                        Exit Sub
                    End If
                End Using
            End If

            ' Reached only when the selection status is not OK. If CurrentMM is already Nothing,
            ' Hide throws and the outer Catch ends the call.
            CurrentMM.Hide()
            CurrentMM = Nothing

        Catch ex As Exception

        End Try
    End Sub

End Module
