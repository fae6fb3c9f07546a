Imports Xunit
Imports System.Windows.Forms
Public Class TmpSmoke
    <Fact>
    Public Sub AllForms()
        NewBrokerageDB()
        Dim asErr As New List(Of String)
        For Each t As Type In GetType(VTBrokerageUI110.frmBrokerManager).Assembly.GetTypes()
            If GetType(Control).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                Try
                    Dim c As Control = CType(Activator.CreateInstance(t, True), Control)
                    If TypeOf c Is Form Then CType(c, Form).Show() : Application.DoEvents() : CType(c, Form).Hide()
                    c.Dispose()
                Catch ex As Exception
                    asErr.Add(t.Name & ": " & If(ex.InnerException, ex).ToString().Split(ChrW(10))(0) & " " & If(ex.InnerException, ex).StackTrace.Split(ChrW(10)).FirstOrDefault(Function(l) l.Contains("/work/main")))
                End Try
            End If
        Next
        IO.File.WriteAllText("/tmp/smoke.txt", String.Join(vbLf, asErr) & vbLf & ErrorLog())
    End Sub
End Class
