' Prints plain text over as many pages as it needs, with a bold title header and a footer on each
' page giving the page number, product name and print time. The three-argument Print builds
' margins of 75 and hands off to the four-argument Print. That method shows the printer dialog,
' splits the text into lines and resets the shared line index, page number and time stamp, then
' starts the PrintDocument. The document raises PrintPage once per page, and PrintPageHandler
' calls PrintHeader, PrintBody and PrintFooter in that order, passing the vertical position by
' reference so each part starts where the previous one ended. PrintBody advances mnLine and
' decides whether another page follows, while PrintFooter advances mnPageNumber.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports ZenveLor

Public Class CPrintText

#Region "Comment"
    ' ********************************************************************************
    '
    ' CPrintText.cls
    '
    ' CPrintText prints plain text to a printer.
    '
    ' ********************************************************************************
#End Region

    '********************************************************************************
    '* Constants
    '********************************************************************************
    ' Default font name
    Private Const FONTNAME As String = "Courier New"
    ' Default font size
    Private Const FONTSIZE As Single = 9

    '********************************************************************************
    '* Members
    '********************************************************************************
    ' Product name
    Protected msProductName As String = String.Empty
    ' Print titles
    Protected msTitleLeft, msTitleRight As String
    ' Date & time of print invocation
    Protected mdDate As Date
    ' Text parts
    Protected masLines() As String
    ' Current line
    Protected mnLine As Integer
    ' Current page number
    Protected mnPageNumber As Integer

    '********************************************************************************
    '* Methods
    '********************************************************************************
    ' Print text
    Public Sub Print(sTitleLeft As String, sTitleRight As String, sText As String)
        ' The string is passed to FilterNativeException and its contents are appended after the
        ' managed stack trace in the logged message.
        Dim sCallStack As String = String.Empty

        Try

            Dim oPageSettings As New PageSettings

            ' PageSettings margins are in hundredths of an inch, so 75 on each side gives 0.75
            ' inch; the four-argument Print makes these settings the document default.
            oPageSettings.Margins.Left = 75
            oPageSettings.Margins.Right = 75
            oPageSettings.Margins.Top = 75
            oPageSettings.Margins.Bottom = 75

            ' Print
            Print(sTitleLeft, sTitleRight, sText, oPageSettings)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    ' Print text with specific page settings
    Public Sub Print(sTitleLeft As String, sTitleRight As String, sText As String, oPageSettings As PageSettings)
        Dim sCallStack As String = String.Empty

        Try

            ' The inner Finally disposes both the dialog and the document whether the user
            ' confirms, cancels, or printing throws.
            Dim oPrintWnd As PrintDialog = New PrintDialog()
            Dim oPrintDoc As New PrintDocument
            Try

            ' Set printer document title
            msTitleLeft = sTitleLeft.Trim
            ' PrintHeader draws the trimmed titles on every page, but DocumentName, shown in the
            ' print queue, gets the untrimmed left title; a Nothing title throws at Trim.
            msTitleRight = sTitleRight.Trim
            oPrintDoc.DocumentName = sTitleLeft

            ' Set page settings
            oPrintDoc.DefaultPageSettings = oPageSettings

            ' Binding the document to the dialog carries the user's printer choice into the
            ' document's PrinterSettings; on Cancel nothing below runs and nothing prints.
            oPrintWnd.Document = oPrintDoc

            ' Open print dialog  
            If oPrintWnd.ShowDialog() = DialogResult.OK Then

                ' Split text into lines
                masLines = Split(sText, vbNewLine)
                ' Splitting on vbNewLine leaves an empty last element when the text ends with a
                ' line break: "a" & vbNewLine & "b" & vbNewLine gives {"a","b",""}, trimmed here
                ' to {"a","b"} so a blank trailing line cannot push output onto an extra page.
                ' Empty text gives one empty element, which the Length > 1 test keeps, so one page
                ' with header and footer still prints.
                If masLines.Length > 1 AndAlso masLines(masLines.Length - 1).Length = 0 Then ReDim Preserve masLines(masLines.Length - 2)

                ' Set page number
                mnPageNumber = 1

                ' Reset line
                mnLine = 0

                ' Set date
                mdDate = Now

                ' Add event handler
                AddHandler oPrintDoc.PrintPage, New PrintPageEventHandler(AddressOf PrintPageHandler)
                ' mnLine, mnPageNumber and mdDate were reset just above because the handler reads
                ' and advances them across every page of this job. The Finally detaches the
                ' handler even if printing throws.
                Try
                    ' Print
                    oPrintDoc.Print()
                Finally
                    ' Remove event handler
                    RemoveHandler oPrintDoc.PrintPage, AddressOf PrintPageHandler
                End Try

            End If

            Finally
                oPrintWnd.Dispose()
                oPrintDoc.Dispose()
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' PrintDocument.Print raises this once per page until PrintBody leaves HasMorePages False;
    ''' progress between pages lives in the class fields, not in the event args.
    ''' </summary>
    Private Sub PrintPageHandler(sender As Object, e As PrintPageEventArgs)
        Dim sCallStack As String = String.Empty

        Try

            ' Drawing starts at the top-left of the margin area. fY is passed ByRef so the
            ' header's height moves the body's start down, while fX stays at the left margin.
            Dim fX As Single = e.MarginBounds.Left
            Dim fY As Single = e.MarginBounds.Top

            PrintHeader(fX, fY, e)
            PrintBody(fX, fY, e)
            ' The footer runs last because it places itself from the bottom margin, whatever fY
            ' is, and increments mnPageNumber after drawing it.
            PrintFooter(fX, fY, e)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, True)
        End Try

    End Sub

    ' Product name
    Public Property ProductName As String
        Get
            Dim sCallStack As String = String.Empty

            Try
                ' An empty stored name falls back to Application.ProductName and caches it;
                ' assigning String.Empty through the setter brings the fallback back on the next
                ' read.
                If msProductName.Length = 0 Then msProductName = Application.ProductName
                ProductName = msProductName

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
            End Try

        End Get
        Set(Value As String)
            msProductName = Value
        End Set
    End Property

    Protected Overridable Sub PrintHeader(fX As Single, ByRef fY As Single, e As PrintPageEventArgs)
        Dim sCallStack As String = String.Empty

        Try

            Dim oGR As Graphics = e.Graphics
            Dim oFont As New Font(FONTNAME, FONTSIZE, FontStyle.Bold)
            Dim fLeft As Single

            ' The left title sits at the left margin. A non-empty right title is right-aligned by
            ' subtracting its measured width from the right margin, e.g. a right margin of 750 and
            ' a width of 120 give x 630.
            oGR.DrawString(msTitleLeft, oFont, Brushes.Black, fX, fY)

            If msTitleRight.Length > 0 Then
                fLeft = e.MarginBounds.Right - oGR.MeasureString(msTitleRight, oFont).Width
                oGR.DrawString(msTitleRight, oFont, Brushes.Black, fLeft, fY)
            End If

            ' Both advances use the left title's height in the bold font: the first moves below
            ' the title line, where the rule is drawn, and the second leaves a blank gap before
            ' the body text.
            fY += oGR.MeasureString(msTitleLeft, oFont).Height

            oGR.DrawLine(Pens.Black, e.MarginBounds.Left, fY, e.MarginBounds.Right, fY)
            fY += oGR.MeasureString(msTitleLeft, oFont).Height

            oFont.Dispose()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, True)
        End Try

    End Sub

    Protected Overridable Sub PrintBody(fX As Single, ByRef fY As Single, e As PrintPageEventArgs)
        Dim sCallStack As String = String.Empty

        Try

            Dim oGR As Graphics = e.Graphics
            Dim oFont As New Font(FONTNAME, FONTSIZE)
            ' The layout size is the whole margin area, so MeasureString below returns the wrapped
            ' height of a long line; a line that wraps to three rows measures about three font
            ' heights.
            Dim oLayoutSize As New SizeF(e.MarginBounds.Width, e.MarginBounds.Height)
            Dim oLayoutRectangle As New RectangleF
            Dim fHeight As Single
            Dim fTempHeight As Single

            ' Get font height
            fHeight = oGR.MeasureString("Dummy_pPqQW", oFont).Height
            ' The sample string mixes ascenders and descenders to give one full line height.
            ' fHeight sizes blank lines and reserves a two-line band above the bottom margin for
            ' the footer. fTop records where this page's body starts, so a first line taller than
            ' the free space is still drawn and consumed instead of producing endless empty pages.
            Dim fTop As Single = fY

            ' Print body lines until page is full
            While mnLine < masLines.Length AndAlso fY + fHeight < e.MarginBounds.Bottom - fHeight * 2

                ' Get line height
                fTempHeight = oGR.MeasureString(masLines(mnLine), oFont, oLayoutSize).Height

                ' Print if enough space
                If fY + fTempHeight <= e.MarginBounds.Bottom - fHeight * 2 OrElse fY = fTop Then

                    ' A line that does not fit is not drawn and mnLine stays put, unless it starts
                    ' the page, where it is drawn clipped to the body area. fY still
                    ' advances. That ends the loop and carries the line to the next page. The
                    ' rectangle stops at the footer band.
                    oLayoutRectangle.X = fX
                    oLayoutRectangle.Y = fY
                    oLayoutRectangle.Width = e.MarginBounds.Width
                    oLayoutRectangle.Height = e.MarginBounds.Bottom - fHeight * 2 - fY

                    ' Draw line
                    oGR.DrawString(masLines(mnLine), oFont, Brushes.Black, oLayoutRectangle)

                    ' Increase line counter
                    mnLine += 1

                End If

                ' Example with MarginBounds.Bottom 1000 and fHeight 15: the body limit is 970, and
                ' at fY 950 a 30-high line would end at 980, so it is skipped. fY then becomes
                ' 980, and the loop test 995 < 970 fails, which leaves that line for the next
                ' page.
                If fTempHeight > 0 Then
                    fY += fTempHeight
                Else
                    ' A measured height of zero falls back to one font height, so blank lines
                    ' still take space and the loop keeps moving toward its end.
                    fY += fHeight
                End If

            End While

            ' True while lines remain, which makes PrintDocument raise PrintPage again with mnLine
            ' where this page stopped; False ends the job.
            e.HasMorePages = (mnLine < masLines.Length)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, True)
        End Try

    End Sub

    Protected Overridable Sub PrintFooter(fX As Single, ByRef fY As Single, e As PrintPageEventArgs)
        Dim sCallStack As String = String.Empty

        Try

            Dim oGR As Graphics = e.Graphics
            Dim oFont As New Font(FONTNAME, FONTSIZE, FontStyle.Bold)
            Dim fLeft As Single
            Dim fHeight As Single
            Dim sText As String

            ' Get font height
            fHeight = oGR.MeasureString("Page " & mnPageNumber, oFont).Height

            ' The rule sits 1.1 footer heights above the bottom margin and the text one height
            ' above it. For example, a bottom of 1000 and a height of 14 put the rule at 984.6 and
            ' the text at 986, so the text ends at the margin.
            fY = e.MarginBounds.Bottom - fHeight * 1.1F

            oGR.DrawLine(Pens.Black, e.MarginBounds.Left, fY, e.MarginBounds.Right, fY)

            fY = e.MarginBounds.Bottom - fHeight

            ' Left text
            oGR.DrawString("Page " & mnPageNumber, oFont, Brushes.Black, fX, fY)

            ' Middle text
            fLeft = e.MarginBounds.Left + (e.MarginBounds.Width - oGR.MeasureString(ProductName, oFont).Width) / 2
            ' The product name is centred by splitting the leftover width in half: a left margin
            ' of 100, a width of 650 and a name 150 wide give x = 100 + 250 = 350.
            oGR.DrawString(ProductName, oFont, Brushes.Black, fLeft, fY)

            ' Right text
            sText = mdDate.ToString
            ' The time stamp uses the default Date.ToString format of the current culture and is
            ' right-aligned like the header's right title; it is the same mdDate on every page of
            ' the job.
            fLeft = e.MarginBounds.Right - oGR.MeasureString(sText, oFont).Width
            oGR.DrawString(sText, oFont, Brushes.Black, fLeft, fY)

            ' The increment comes after drawing, so the first page shows 1 and the next PrintPage
            ' shows 2; Print resets it to 1 for each job.
            mnPageNumber += 1

            oFont.Dispose()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, True)
        End Try

    End Sub

End Class
