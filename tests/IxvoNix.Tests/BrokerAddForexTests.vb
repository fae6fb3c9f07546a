Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Edit > Broker Settings, Add (licence-gated, and the MB Trading client is made only under the
''' brokerage licence: the test starts behind both, with the window's forex lists from the shipped
''' Vendors.otd): an MB Trading account takes the forex spot code and contributor the form preselects.
''' </summary>
Public Class BrokerAddForexTests

    Private Shared Function Field(ByVal oForm As Form, ByVal sName As String) As Object
        Return oForm.GetType().GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oForm)
    End Function

    <Fact>
    Public Sub AnMBTradingAccountTakesTheDefaultForexSpotCode()
        Program.Main()
        Dim aoValues(17) As Object
        ChooseWithDialog(Of Form)(Item("mnuEditBrokerSettings"),
            Sub(oSettings)
                ' As CBrokerManager adds the client under the brokerage licence.
                Dim oBrokers As ZenveLor.IBrokerClientCollection = CType(Activator.CreateInstance(Field(oSettings, "mcolBrokers").GetType()), ZenveLor.IBrokerClientCollection)
                oBrokers.AddClient("MB Trading", CType(Activator.CreateInstance(Assembly.Load("VTMBTrading110").GetType("VTMBTrading110.CMBClient"), New Object(6) {}), ZenveLor.IBrokerClient))
                Dim oAdd As Form = CType(Activator.CreateInstance(oSettings.GetType().Assembly.GetType("VTBrokerageEngine110.frmBrokerAdd"), True), Form)
                oAdd.GetType().GetMethod("Initialize", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oAdd,
                    {oBrokers, Field(oSettings, "mcolForexSpotCodes"), Field(oSettings, "mcolForexContributors"), Field(oSettings, "mdtBrokers"), "", ""})
                oAdd.GetType().GetMethod("GetValues", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oAdd, aoValues)
                oAdd.Dispose()
            End Sub)

        Assert.Equal("MB Trading", aoValues(0))
        Assert.Equal("A0", aoValues(14))
        Assert.Equal("", aoValues(15))
    End Sub

End Class
