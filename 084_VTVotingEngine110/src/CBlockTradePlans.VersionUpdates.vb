' Migrates one trade-plan block's stored data from the strategy version recorded in its ini file
' to the current "2016 PR3D" format, and then records that version. CheckVersion reads the version
' string and hands the block to a single UpdateTo step. That step reads the block's old table or
' binary blob, rebuilds an ITradePlanTemplate through moTradePlanMgr, and writes it back with
' SaveTemplateData. When nothing can be rebuilt, the step clears the block's plans instead. Every
' UpdateTo step ends by setting its ByRef version to "2016 PR3D", so at most one step runs per
' call, and Option Compare Text makes the version matches case-insensitive. CompileTemplate
' compiles a template's long and short plans under names derived from a block ID.
Option Compare Text

Imports ZenveLor
Imports VTDataStoreAPI110
Imports VTIndicators110
Imports VTLanguage110
Imports QuareRo
Imports VelnoMex
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports VTEditor110
Imports C1.Win.C1TrueDBGrid

Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable

#Region "Private Variables"
#End Region

#Region "Public Interface"

#End Region

#Region "Serialization"


#End Region
#Region "ProRealTime Conversion"


#End Region


#Region "Private Methods"
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Check to see if the data for this block must be updated.
    ''' </summary>
    ''' <param name="oIni">The open ini file.</param>
    ''' <param name="oConn">The open database connection.</param>
    ''' ----------------------------------------------------------------------------
    Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection)

        ' The version is read from the General section, and a missing key yields an empty string.
        ' An empty or unknown version matches no case below, so neither the block's data nor the
        ' ini is changed.
        Dim sVersion As String

        'Bring the version number of the ini file up to the current version.  If this
        'block was modified by a strategy from 2005 that was never touched by the new
        'strategy builder, we need to add the strategy version if it does not exist.
        UpdateVersion(oIni)

        'Get the version number
        sVersion = oIni.LoadData("General", "StrategyVersion", "")

        'When you add a new case here, you must update the Current version number
        'variable; add code to the private functions to bring the data from one version
        'to the next.
        Select Case sVersion
            ' The data is already current, so no table or blob is touched and the ini is not
            ' rewritten.
            Case "2016 PR3D"
                'This is the current version.
                Exit Sub
            ' The oldest format kept plans in an <id>_TradePlans table. When that table is absent
            ' there is nothing to convert, so the ini is stamped with the current version directly
            ' and the method returns.
            Case "2005 R1"
                If oConn.TableExists(msUniqueID & "_TradePlans") Then
                    ' UpdateTo2006PR4K hands back "2016 PR3D" in sVersion, so the save below
                    ' writes the current version and none of the following Select Case blocks
                    ' match.
                    UpdateTo2006PR4K(oConn, sVersion)
                    oIni.SaveData("General", "StrategyVersion", sVersion)
                Else
                    oIni.SaveData("General", "StrategyVersion", "2016 PR3D")
                    Exit Sub
                End If
        End Select

        ' From here on, each Select Case tests one old version and runs the step that reads that
        ' version's layout. Because every step returns "2016 PR3D", only the first matching block
        ' runs. For example, a stored "2010 PR3H" skips every earlier case, runs UpdateTo2010PR3I,
        ' and saves "2016 PR3D", after which the remaining cases no longer match.
        Select Case sVersion
            Case "2006 PR4K"
                ' The version is saved right after the step, using the value the step handed back
                ' rather than the one read from the ini.
                UpdateTo2006PR5K(oConn, sVersion)
                'Fall through
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2006 PR5K"
                UpdateTo2007PR2C(oConn, sVersion)
                'Fall through
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2007 PR2C"
                UpdateTo2007PR3A(oConn, sVersion)
                'Fall through
                oIni.SaveData("General", "StrategyVersion", sVersion)

        End Select

        Select Case sVersion
            Case "2007 PR3A"
                UpdateTo2007PR3D(oConn, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)

                'Fall through
        End Select

        Select Case sVersion
            Case "2007 PR3D"
                UpdateTo2007PR3E(oConn, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
                'Fall through
        End Select

        Select Case sVersion
            Case "2007 PR3E"
                UpdateTo2007PR3I(oConn, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
                'Fall through
        End Select

        Select Case sVersion
            Case "2007 PR3I"
                UpdateTo2007PR3K(oConn, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)

                'Fall through
        End Select

        ' From this step on, the block ID is passed in explicitly instead of each step reading
        ' msUniqueID itself.
        Select Case sVersion
            Case "2007 PR3K"
                UpdateTo2010PR3G(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2010 PR3G"
                UpdateTo2010PR3H(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2010 PR3H"
                UpdateTo2010PR3I(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2010 PR3I"
                UpdateTo2010PR3K(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2010 PR3K"
                UpdateTo2010PR3L(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2010 PR3L"
                UpdateTo2011PR3L(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Select Case sVersion
            Case "2011 PR3L"
                UpdateTo2011PR3X(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select
        Select Case sVersion
            Case "2011 PR3X"
                UpdateTo2013PR2G(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select
        Select Case sVersion
            Case "2013 PR2G"
                UpdateTo2016PR3A(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select
        ' This is the last step; its result is the version that the first Select Case exits on.
        Select Case sVersion
            Case "2016 PR3A"
                UpdateTo2016PR3D(oConn, msUniqueID, sVersion)
                oIni.SaveData("General", "StrategyVersion", sVersion)
        End Select

        Return


    End Sub


    ''' <summary>
    ''' Converts the oldest layout by replacing the &lt;id&gt;_TradePlans table with a freshly
    ''' created one and refilling it from the template that was enabled. The template name must be
    ''' captured before the drop, because the drop discards the row that holds it. When the table
    ''' does not exist, the database is left untouched but the current version is still reported.
    ''' </summary>
    Private Sub UpdateTo2006PR4K(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim oReader As OleDb.OleDbDataReader
        Dim oTemplate As ITradePlanTemplate
        Dim sSQL, sPriorTemplate As String

        ' The name stays Nothing when no enabled row exists, which skips the reload below and
        ' leaves the recreated table empty.
        sPriorTemplate = Nothing

        If oConn.TableExists(msUniqueID & "_TradePlans") Then

            'Store the template name so we can reload the template data.
            sSQL = "Select [Template] FROM [" & msUniqueID & "_TradePlans] WHERE [Enabled] = True"
            ' Only the first enabled row is read; any further enabled rows are ignored.
            oReader = oConn.GetDataReader(sSQL)
            If oReader.HasRows Then

                oReader.Read()
                sPriorTemplate = Convert.ToString(oReader("Template"))

            End If
            ' The reader is closed before the table is dropped and recreated over the same
            ' connection.
            oReader.Close()

            'Drop the old plan
            sSQL = "Drop Table [" & msUniqueID & "_TradePlans]"
            ' The drop removes every old row along with the schema; CreateTradePlanTable then
            ' rebuilds the table under the same block ID.
            oConn.ExecuteNonQuery(sSQL)

            'And recreate it
            CreateTradePlanTable(msUniqueID, oConn)

            'If a template was being used, reload the template data.
            If Not sPriorTemplate Is Nothing AndAlso sPriorTemplate.Length > 0 Then

                ' The template's content comes from the trade plan manager by name, not from the
                ' dropped table, so only the name had to survive the drop.
                oTemplate = moTradePlanMgr.TradePlanTemplate(sPriorTemplate)
                SaveTemplateData(oConn, oTemplate, msUniqueID)

            End If

        End If

        ' This value is handed back to CheckVersion, which saves it and so skips every later step.
        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' Moves template data into its current location when the block has an &lt;id&gt;_Data table.
    ''' The stored template name is looked up in the manager and, if found, its data is saved for
    ''' this block. A name the manager cannot resolve clears the block's plans instead. Without the
    ''' table, nothing is written.
    ''' </summary>
    Private Sub UpdateTo2006PR5K(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            'Load to get the template name so we can reload the template data in the new
            'location.
            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, Nothing)
            ' LoadTradePlanData is given Nothing for its stream argument, so only the template
            ' name it supplies is used in this step.
            oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
            If Not oTemplate Is Nothing Then

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                ' A missing or unknown template leaves nothing to save, so the block's plans are
                ' cleared.
                ClearPlans(oConn, msUniqueID)

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' Takes the same steps as UpdateTo2006PR5K: resolve the stored template name through the
    ''' manager and save that template, or clear the plans when the name cannot be resolved.
    ''' </summary>
    Private Sub UpdateTo2007PR2C(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            'Load to get the template name so we can reload the template data in the new
            'location.
            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, Nothing)
            oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
            If Not oTemplate Is Nothing Then

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                ClearPlans(oConn, msUniqueID)

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' The blob in this layout holds one trade plan in the "2007 PR2C" format rather than a whole
    ''' template. When a blob is present, it is decoded into that single plan and wrapped in a new
    ''' template named by sTemplate. When it is missing or empty, the method falls back to looking
    ''' the template up by name, as the earlier steps do.
    ''' </summary>
    Private Sub UpdateTo2007PR3A(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, abytStream)


            ' A Nothing array and a zero-length array are both treated as having no blob.
            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                ' The BinaryReader reads sequentially from the start of the in-memory copy of the
                ' blob.
                oReader = New BinaryReader(oMemory)

                'Get the 2007 PR2C Trade Plan to convert from...
                oPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR2C")

                'Create a new template since we had saved a trade plan in the past
                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Store the current plan in the template name.  This is what was happening
                'when the template was saved in 2006.  The plan was just stored
                With oTemplate

                    .TemplateName = sTemplate
                    ' The single stored plan supplies both sides. The long side gets the decoded
                    ' object, and the short side gets the result of CloneTradePlan instead of the
                    ' same reference.
                    .LongPlan = oPlan
                    .ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)

                End With

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                ' On the no-blob path, the template comes entirely from the manager and none of
                ' the data read above is used.
                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, msUniqueID)

                Else

                    ClearPlans(oConn, msUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' Performs the same conversion as UpdateTo2007PR3A, except that the single plan in the blob is
    ''' decoded with the "2007 PR3A" layout.
    ''' </summary>
    Private Sub UpdateTo2007PR3D(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, abytStream)

            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                'Get the 2007 PR3A Trade Plan to convert from...
                oPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3A")

                'Create a new template since we had saved a trade plan in the past
                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Store the current plan in the template name.  This is what was happening
                'when the template was saved in 2006.  The plan was just stored
                With oTemplate

                    .TemplateName = sTemplate
                    .LongPlan = oPlan
                    .ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)

                End With

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, msUniqueID)

                Else

                    ClearPlans(oConn, msUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' From this layout on, the blob holds a whole template: its name, then the long plan, then the
    ''' short plan, each plan in the "2007 PR3D" format. All reads share one BinaryReader, so they
    ''' must stay in the order the data was written; reordering them would misread every later
    ''' field.
    ''' </summary>
    Private Sub UpdateTo2007PR3E(ByVal oConn As CADOConnection, ByRef sVersion As String)
        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                ' The name comes from the blob itself; the sTemplate filled by LoadTradePlanData
                ' is only used on the fallback path.
                oTemplate.TemplateName = oReader.ReadString

                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3D")
                ' Reading resumes where the long plan's decoding stopped, so
                ' TradePlanFromPriorBinary must consume exactly one plan per call.
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3D")

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, msUniqueID)

                Else

                    ClearPlans(oConn, msUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' Uses the same blob layout as UpdateTo2007PR3E, with both plans decoded as "2007 PR3E".
    ''' </summary>
    Private Sub UpdateTo2007PR3I(ByVal oConn As CADOConnection, ByRef sVersion As String)
        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                oTemplate.TemplateName = oReader.ReadString

                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3E")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3E")

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, msUniqueID)

                Else

                    ClearPlans(oConn, msUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"

    End Sub

    ''' <summary>
    ''' Uses the same layout again, with "2007 PR3I" plans. In each binary step, the string passed
    ''' to TradePlanFromPriorBinary is the version being read, which is the version CheckVersion
    ''' matched before calling the step.
    ''' </summary>
    Private Sub UpdateTo2007PR3K(ByVal oConn As CADOConnection, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(msUniqueID & "_Data") Then

            Call LoadTradePlanData(msUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                oTemplate.TemplateName = oReader.ReadString

                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3I")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3I")

                SaveTemplateData(oConn, oTemplate, msUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, msUniqueID)

                Else

                    ClearPlans(oConn, msUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' This step is Friend and takes sUniqueID, so it can migrate the tables of any block ID rather
    ''' than only this instance's msUniqueID; it still uses this instance's moTradePlanMgr. The blob
    ''' holds a name followed by long and short plans in the "2007 PR3K" format.
    ''' </summary>
    Friend Sub UpdateTo2010PR3G(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.TemplateName = oReader.ReadString

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3K")
                ' Both plans are written back together below, so a blob that decodes only partly
                ' cannot be saved as a half-converted template by this step.
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2007 PR3K")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' The "2010 PR3G" layout carries no target field, so the template target is fixed to
    ''' stocks/futures before the name and both plans are read.
    ''' </summary>
    Friend Sub UpdateTo2010PR3H(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuStocksFutures
                oTemplate.TemplateName = oReader.ReadString

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3G")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3G")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' In the "2010 PR3H" layout, the blob starts with two Int16 values, the target and then the
    ''' options class, ahead of the name. They must be read in that order so the string and the
    ''' plans start at the right offsets.
    ''' </summary>
    Friend Sub UpdateTo2010PR3I(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3H")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3H")

                ' After decoding, each plan's own TemplateTarget is set from the header value, so
                ' the plans agree with their template.
                oTemplate.LongPlan.TemplateTarget = oTemplate.Target
                oTemplate.ShortPlan.TemplateTarget = oTemplate.Target

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Reads the same header and plan layout as UpdateTo2010PR3I, with plans decoded as "2010
    ''' PR3I", and also copies the target into both plans.
    ''' </summary>
    Friend Sub UpdateTo2010PR3K(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3I")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3I")

                oTemplate.LongPlan.TemplateTarget = oTemplate.Target
                oTemplate.ShortPlan.TemplateTarget = oTemplate.Target

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Reads the same header and plans as UpdateTo2010PR3K, then derives CopyLong, because this
    ''' layout does not store it. The short plan counts as a copy of the long plan when a clone of
    ''' the long plan, switched to the sell side, compares equal to the stored short plan.
    ''' </summary>
    Friend Sub UpdateTo2010PR3L(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oPlan As ITradePlan
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3K")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3K")

                oTemplate.LongPlan.TemplateTarget = oTemplate.Target
                oTemplate.ShortPlan.TemplateTarget = oTemplate.Target

                ' LongSide is set on the long plan before cloning, so the clone starts as a
                ' long-side plan and differs only by the changes made below.
                oTemplate.LongPlan.LongSide = True
                oPlan = moTradePlanMgr.CloneTradePlan(oTemplate.LongPlan)
                ' The clone is turned into a sell-direction, short-side plan so it can be compared
                ' with the stored short plan. If CompareTo returns 0, CopyLong is True; any
                ' nonzero result gives False.
                oPlan.SetPlanDirection(IOrder.enuOrderAction.enuSell)
                oPlan.LongSide = False

                'Compare will not look at plan dollar goals, but will look
                'at everything including max loss percentages
                oTemplate.CopyLong = oPlan.CompareTo(oTemplate.ShortPlan, True) = 0

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' From the "2010 PR3L" layout on, CopyLong is stored as a Boolean right after the name, so it
    ''' is read rather than derived. This step also does not reassign the plans' TemplateTarget.
    ''' </summary>
    Friend Sub UpdateTo2011PR3L(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString
                ' CopyLong sits between the name and the plans, so reading it here keeps the plan
                ' decoding aligned.
                oTemplate.CopyLong = oReader.ReadBoolean

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3L")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2010 PR3L")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Uses the same header of target, options class, name and CopyLong, with plans in the "2011
    ''' PR3L" format.
    ''' </summary>
    Friend Sub UpdateTo2011PR3X(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString
                oTemplate.CopyLong = oReader.ReadBoolean

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2011 PR3L")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2011 PR3L")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Uses the same header, with plans in the "2011 PR3X" format.
    ''' </summary>
    Friend Sub UpdateTo2013PR2G(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)


                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString
                oTemplate.CopyLong = oReader.ReadBoolean

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2011 PR3X")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2011 PR3X")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Uses the same header, with plans in the "2013 PR2G" format.
    ''' </summary>
    Friend Sub UpdateTo2016PR3A(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)


                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString
                ' As in the preceding steps, CopyLong is read before the two plans because that is
                ' its position in the stored data.
                oTemplate.CopyLong = oReader.ReadBoolean

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2013 PR2G")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2013 PR2G")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        sVersion = "2016 PR3D"


    End Sub


    ''' <summary>
    ''' This is the final step. It reads a "2016 PR3A" blob and rewrites it through SaveTemplateData
    ''' before the version is reported as current. A block whose blob is missing or empty instead
    ''' gets the template found by name, or has its plans cleared.
    ''' </summary>
    Friend Sub UpdateTo2016PR3D(ByVal oConn As CADOConnection, ByVal sUniqueID As String, ByRef sVersion As String)

        Dim abytStream() As Byte
        Dim oReader As BinaryReader
        Dim oMemory As MemoryStream
        Dim oTemplate As ITradePlanTemplate
        Dim sTemplate As String

        If oConn.TableExists(sUniqueID & "_Data") Then

            Call LoadTradePlanData(sUniqueID, oConn, sTemplate, abytStream)


            If (Not abytStream Is Nothing AndAlso abytStream.Length > 0) Then

                oMemory = New MemoryStream(abytStream)
                oReader = New BinaryReader(oMemory)

                oTemplate = moTradePlanMgr.EmptyTemplate()

                'Common data.
                oTemplate.Target = oReader.ReadInt16()
                oTemplate.OptionsClass = oReader.ReadInt16()
                oTemplate.TemplateName = oReader.ReadString
                oTemplate.CopyLong = oReader.ReadBoolean

                'Trade plan data which is its own serialization process.
                oTemplate.LongPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2016 PR3A")
                oTemplate.ShortPlan = moTradePlanMgr.TradePlanFromPriorBinary(oReader, "2016 PR3A")

                SaveTemplateData(oConn, oTemplate, sUniqueID)

            Else

                oTemplate = moTradePlanMgr.TradePlanTemplate(sTemplate)
                If Not oTemplate Is Nothing Then

                    SaveTemplateData(oConn, oTemplate, sUniqueID)

                Else

                    ClearPlans(oConn, sUniqueID)

                End If

            End If

        End If

        ' Every step ends with this same value, which is what stops CheckVersion from running any
        ' further step.
        sVersion = "2016 PR3D"


    End Sub

    ''' <summary>
    ''' Compiles the long plan and then the short plan, naming each by suffixing the block ID; for
    ''' example, block "B7" gives "B7_LongPlan" and "B7_ShortPlan". The short plan is compiled only
    ''' when the long one succeeds, and the result is that of the last plan compiled. sErrorMsg is
    ''' passed to both calls and holds whatever the failing CompilePlan left in it.
    ''' </summary>
    Friend Function CompileTemplate(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oTemplate As ITradePlanTemplate, ByRef sErrorMsg As String) As Boolean

        If CompilePlan(sStrategyName, sBlockID & "_LongPlan", oTemplate.LongPlan, sErrorMsg) Then

            Return CompilePlan(sStrategyName, sBlockID & "_ShortPlan", oTemplate.ShortPlan, sErrorMsg)

        End If

        ' This line is reached only when the long plan fails to compile; the short plan is then
        ' not compiled at all.
        Return False

    End Function

#End Region
End Class
