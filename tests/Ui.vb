Imports System.Reflection
Imports System.Threading
Imports DWM_01_Updater

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a job on a thread of its own that shows the program's main form, as the program's UI
''' thread does, and collects the text of every message box the job opens, closing each.
''' </summary>
Friend Module Ui
    Friend ReadOnly Property Main As FrmMain
        Get
            Return DWM_01_Updater.My.MyProject.Forms.FrmMain
        End Get
    End Property

    Friend Function Boxes(ByVal job As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Dim watch As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler watch.Tick,
                    Sub()
                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                            If box.GetType().Name = "MessageBoxForm" Then
                                texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                box.Close()
                            End If
                        Next
                    End Sub
                Try
                    Main.Show()
                    watch.Start()
                    job()
                Catch ex As Exception
                    failure = ex
                Finally
                    watch.Dispose()
                    Main.Close()
                    Application.DoEvents()
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception("The job failed", failure)
        Return texts
    End Function

    ''' <summary>Raises a control's event the way a key or the mouse would.</summary>
    Friend Sub Raise(ByVal target As Control, ByVal name As String, ByVal e As EventArgs)
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub
End Module
