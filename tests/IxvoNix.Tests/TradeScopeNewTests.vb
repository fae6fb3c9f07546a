' Opens the TradeScope manager through the main form's Tools > TradeScope handler, while a 100 ms
' timer drives the windows it shows. On the first tick with only the manager visible, the timer
' clicks New. When the new-TradeScope dialog appears, it records the base choices, names the copy
' "Made" and clicks OK. Once the bases are recorded, or after 50 manager ticks, it stops and
' closes the manager, so the handler returns.
Imports System.IO
Imports System.Windows.Forms

''' <summary>Tools > TradeScope (licence-gated in the menu): a new TradeScope from the shipped base.</summary>
Public Class TradeScopeNewTests

    <Fact>
    Public Sub ANewTradeScopeIsCopiedFromTheShippedBase()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim sNew As String = Path.Combine(msDir, "TradeScope", "Made.otd")
        ' Removing an earlier copy makes the File.Exists check reflect only this run.
        File.Delete(sNew)
        Dim asBases() As String = Nothing, nTicks As Integer
        Dim oTimer As New Timer With {.Interval = 100}
        ' Each window's button is clicked after the tick, so the timer goes on inside the modal dialogs.
        AddHandler oTimer.Tick, Sub()
                                    Dim oForms As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
                                    Dim oNew As Form = oForms.FirstOrDefault(Function(f) f.GetType().Name = "frmTradeScopeNew")
                                    Dim oManager As Form = oForms.FirstOrDefault(Function(f) f.GetType().Name = "frmTradeScopeManager")
                                    If Not oNew Is Nothing Then
                                        ' The bases stay Nothing until the first visit, so the
                                        ' dialog is filled and confirmed just once even if it is
                                        ' still visible on later ticks.
                                        If asBases Is Nothing Then
                                            asBases = CType(Ctl(oNew, "cmbTradeScopeBase"), ComboBox).Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray()
                                            Ctl(oNew, "txtTradeScopeName").Text = "Made"
                                            oNew.BeginInvoke(New Action(AddressOf CType(Ctl(oNew, "cmdOK"), Button).PerformClick))
                                        End If
                                    ElseIf Not oManager Is Nothing Then
                                        ' Counts only ticks where the new dialog is not visible;
                                        ' 50 of them at 100 ms caps the wait at about five
                                        ' seconds.
                                        nTicks += 1
                                        If asBases Is Nothing AndAlso nTicks = 1 Then
                                            oManager.BeginInvoke(New Action(AddressOf CType(Ctl(oManager, "cmdNew"), Button).PerformClick))
                                        ElseIf Not asBases Is Nothing OrElse nTicks > 50 Then
                                            oTimer.Stop()
                                            oManager.Close()
                                        End If
                                    End If
                                End Sub
        oTimer.Start()
        ' As mdiMain's Tools > TradeScope calls it.
        Converted().mnuToolsTradeScopeClick()
        oTimer.Dispose()

        Assert.Equal({"Default"}, asBases)
        Assert.True(File.Exists(sNew), LoggedErrors())
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
