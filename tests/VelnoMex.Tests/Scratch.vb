Imports Xunit
Imports System.Windows.Forms
Public Class Scratch
    <Fact>
    Public Sub Smoke()
        Dim sDir = TestFolder.NewProgramFolder()
        Dim t = GetType(VelnoMex.CIni).Assembly.GetType("VelnoMex.ctlThrottleOrders")
        Dim o As Object = Activator.CreateInstance(t)
        Dim f As New Form()
        f.Controls.Add(CType(o, Control))
        f.Show()
        Application.DoEvents()
        t.GetMethod("Initialize", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(o, New Object() {New VelnoMex.CIni(), "Paper", "Acct", Nothing})
        Application.DoEvents()
        Dim g = CType(t.GetProperty("tdbOrders", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(o), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Dim s As New System.Text.StringBuilder
        s.AppendLine("cols=" & g.Splits(0).DisplayColumns.Count & " ctl0=" & g.Controls(0).GetType().Name & " ctl1=" & g.Controls(1).GetType().Name)
        For i = 0 To g.Splits(0).DisplayColumns.Count - 1
            s.AppendLine(g.Splits(0).DisplayColumns(i).Name & " vis=" & g.Splits(0).DisplayColumns(i).Visible & " w=" & g.Splits(0).DisplayColumns(i).Width & " locked=" & g.Splits(0).DisplayColumns(i).Locked)
        Next
        System.IO.File.WriteAllText("/tmp/w/smoke.txt", s.ToString)
        f.Close()
    End Sub
End Class
