Friend Class CCrystalUtils
	
  ''' <summary>
  ''' Private, so the class is used only through its shared members.
  ''' </summary>
  Private Sub New()
    MyBase.New()
  End Sub
	
  Friend Shared Function ShowReport(ByVal oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                                    ByVal nReportType As ZenveLor.enuReportTypes, _
                                    ByVal sReportTitle As String, _
                                    ByVal colSortFields As SortedList, _
                                    ByVal bPrint As Boolean, _
                                    ByVal bModal As Boolean) As frmReport
    Dim oForm As New frmReport

    With oReport

      If bPrint Then
        ' Prints one uncollated copy; start and end page 0 print every page. No form is shown, so
        ' the function returns Nothing.
        Call .PrintToPrinter(1, False, 0, 0)
      Else

        Call oForm.Initialize(nReportType, oReport, sReportTitle, colSortFields)

        If bModal Then
          Call oForm.ShowDialog()
          Call oForm.Dispose()
        Else
          Call oForm.Show()
          ' Only the non-modal form is returned, so the caller can keep a reference to it. After a
          ' modal dialog closes, the result is Nothing.
          ShowReport = oForm
        End If

      End If

    End With

  End Function

  Friend Overloads Shared Sub SetFromXMLSchema(ByVal oDataset As DataSet, _
                                               ByVal sSchemaName As String)

    Dim oAssembly As System.Reflection.Assembly
    Dim oStream As System.IO.Stream
    Dim sAssemblyName As String

    oAssembly = System.Reflection.Assembly.GetExecutingAssembly

    ' The schemas are this library's resources, named by its own name (not the program's, which
    ' My.Application gives), a dot, then sSchemaName: "VTReportingEngine110.R.xsd" for "R.xsd".
    sAssemblyName = oAssembly.GetName().Name

    oStream = oAssembly.GetManifestResourceStream(sAssemblyName & "." & _
                                                  sSchemaName)
    oDataset.ReadXmlSchema(oStream)
    oStream.Close()

  End Sub

  Public Shared Sub SetDataSources(ByVal oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                                   ByVal oDataset As DataSet)

    Dim oTable As CrystalDecisions.CrystalReports.Engine.Table
    Dim oReportObj As CrystalDecisions.CrystalReports.Engine.ReportObject
    Dim oSubReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Dim oSubReportObj As CrystalDecisions.CrystalReports.Engine.SubreportObject

    'The new method of reassigning the datasource for crystal 8.5 (?)does not work.
    'Now uses manual method used in Crystal and Access 97 reports.
    ' The existing method caused performance problems when taking a project report with
    ' a large number of actions

    With oReport

      ' The renderer here reads no layout to name the report's tables: the data set's tables,
      ' named as the report reads them, become its tables (stubs/CrystalDecisions).
      .SetDataSource(oDataset)

      ' Subreport tables are bound separately from the main report's tables. Tables are matched to
      ' DataSet tables by name, and tables with no match keep their current source.
      For Each oReportObj In .ReportDefinition.ReportObjects
        If oReportObj.Kind = CrystalDecisions.Shared.ReportObjectKind.SubreportObject Then
          oSubReportObj = CType(oReportObj, CrystalDecisions.CrystalReports.Engine.SubreportObject)
          oSubReport = .OpenSubreport(oSubReportObj.SubreportName)
          For Each oTable In oSubReport.Database.Tables
            If oDataset.Tables.IndexOf(oTable.Name) >= 0 Then
              oTable.SetDataSource(oDataset.Tables(oTable.Name))
            End If
          Next
        End If
      Next

      For Each oTable In .Database.Tables
        If oDataset.Tables.IndexOf(oTable.Name) >= 0 Then
          oTable.SetDataSource(oDataset.Tables(oTable.Name))
        End If
      Next

    End With
  End Sub

  Friend Overloads Shared Sub ApplyConnectionInfo(ByVal oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal sUserID As String, ByVal sPassword As String, ByVal sDBPath As String)

    Dim oTable As CrystalDecisions.CrystalReports.Engine.Table

    Dim oConnectionInfo As New CrystalDecisions.Shared.ConnectionInfo
    Dim oTableLogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo

    ' The same path is used as both the server and the database name.
    oConnectionInfo.ServerName = sDBPath
    oConnectionInfo.DatabaseName = sDBPath
    oConnectionInfo.UserID = sUserID
    oConnectionInfo.Password = sPassword

    oTableLogOnInfo.ConnectionInfo = oConnectionInfo

    ' Logon details go to the main report's tables only, not to subreport tables.
    For Each oTable In oReport.Database.Tables
      oTable.ApplyLogOnInfo(oTableLogOnInfo)
    Next

  End Sub

	Friend Shared Sub SetFieldFormulas(ByVal oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal colFieldFormulas As SortedList)

		Dim sKey, sFormula As String
		Dim nCount As Integer
		Dim n As Integer

		If colFieldFormulas Is Nothing Then Exit Sub
		n = colFieldFormulas.Count

		If n = 0 Then Exit Sub

		With oReport

			For nCount = 0 To n - 1
				sKey = CStr(colFieldFormulas.GetKey(nCount))
				sFormula = CStr(colFieldFormulas.Item(sKey))
				' Each key must name an existing formula field in the report.
				.DataDefinition.FormulaFields.Item(sKey).Text = sFormula
			Next

		End With

	End Sub

End Class
