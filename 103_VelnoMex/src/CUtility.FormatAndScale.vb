' Collects stand-alone helpers for CUtility: byte-swapping colours, reading an image's size,
' culture-aware text for prices, dates, volumes and numbers, mapping points between linear and
' logarithmic scales, translating keyboard and mouse state, and checking memory. Most members are
' Shared; GetBitmapSize, the three ...ToUSVB6 wrappers and the memory functions need an instance.
' The methods share no state. ScaleCoordinates is the entry point for the two private scale
' mappers, and RunningLowOnMemory builds on AvailableMemory and ConsumedMemory. Each public
' member's catch runs only when FilterNativeException accepts the exception; the error then goes
' to LogError with the text in sFilter, and if LogError returns, a function yields its result
' type's default value.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Windows.Forms
Imports System.IO
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.XMLErrorConverter
Imports ZenveLor.modLocalize
Imports ZenveLor.modGlobals
Imports ZenveLor.modOTFile
Imports ZenveLor.modRegistry
Imports ZenveLor.modStringValues
Imports System.Runtime.InteropServices

Partial Public Class CUtility
    '** globally accessible functions that can be used stand-alone.

    Shared Function ReverseColor(ByVal nColor As Integer) As Integer
        '** result is of the form &H00bbggrr (hex)
        Dim sFilter As String = String.Empty

        Try
            Dim nRed As Integer
            Dim nGreen As Integer
            Dim nBlue As Integer
            Dim nSign As Integer

            ' Keeps the top byte (bits 24-31) so it can be ORed back unchanged after the swap;
            ' &HFF000000 is a negative Integer literal, so the And masks exactly those bits.
            nSign = nColor And &HFF000000

            nColor = nColor And &HFFFFFF 'strip sign

            ' The three low bytes are pulled out by division and modulo. For &H123456, nRed=&H12,
            ' nGreen=&H34 and nBlue=&H56, and the result below is &H563412: the outer two bytes
            ' trade places and the middle one stays put.
            nRed = (nColor \ &H10000) Mod &H100
            nGreen = (nColor \ &H100) Mod &H100
            nBlue = (nColor \ &H1) Mod &H100

            '** reverse
            ReverseColor = ((nBlue * &H10000) + (nGreen * &H100) + (nRed * &H1)) Or nSign

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Function GetBitmapSize(ByVal sBitmapPath As String, ByRef nWidth As Integer, ByRef nHeight As Integer) As Boolean
        '** given a physical bitmap file retrieves its size.
        Dim sFilter As String = String.Empty

        Try
            ' Outputs are cleared first so every False return leaves both at 0.
            nWidth = 0
            nHeight = 0

            If Not File.Exists(sBitmapPath) Then
                GetBitmapSize = False
                Exit Function
            End If

            Dim oImage As System.Drawing.Image

            Try
                ' Image.FromFile throws for a file it cannot decode as an image; that case is
                ' reported as False and is not logged.
                oImage = System.Drawing.Image.FromFile(sBitmapPath)

            Catch ex As System.Exception
                GetBitmapSize = False
                Exit Function

            End Try

            nWidth = oImage.Width
            nHeight = oImage.Height

            ' Dispose releases the file that FromFile keeps open for the image's lifetime, so the
            ' file can be moved or overwritten afterwards.
            oImage.Dispose()

            GetBitmapSize = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function FormatPrice(ByVal fPrice As Single) As String
        Dim sFilter As String = String.Empty

        Try
            Dim sFormatted As String

            ' Two fixed decimals is the normal display; Format and CStr both use the current
            ' culture, so the two lengths compare like for like.
            sFormatted = Format(fPrice, "0.00")
            ' A longer plain string means rounding dropped digits, so the unrounded text wins:
            ' 1.2345 gives "1.23" (4 chars) against "1.2345" (6 chars) and returns "1.2345", while
            ' 1.5 keeps "1.50" because "1.5" is shorter.
            If Len(CStr(fPrice)) > Len(sFormatted) Then
                sFormatted = fPrice 'show full value
            End If

            FormatPrice = sFormatted

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function FormatPrice(ByVal fPrice As Double) As String
        Dim sFilter As String = String.Empty

        Try
            Dim sFormatted As String

            ' Same rule as the Single overload, applied at Double precision.
            sFormatted = Format(fPrice, "0.00")
            If Len(CStr(fPrice)) > Len(sFormatted) Then
                sFormatted = fPrice 'show full value
            End If

            FormatPrice = sFormatted

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function FormatDate(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Integer) As String
        Dim sFilter As String = String.Empty

        Try
            Dim sShortDate As String
            Dim nSepIdx As Integer

            ' The current culture's short date pattern is the starting point for every
            ' periodicity.
            sShortDate = Format(dDate, "short date")

            '** remove the year, i.e. everything from the second
            '** date separator on
            If CPeriod.IsIntradayPeriodicity(nPeriodicity) Then
                ' For intraday data the text is cut just before the second date separator, so a
                ' dd/MM/yyyy pattern keeps dd/MM plus a trailing space ahead of the time. If the
                ' pattern has fewer than two separators the date part is dropped and only the time
                ' is shown.
                nSepIdx = sShortDate.IndexOf(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
                If nSepIdx > 0 Then
                    nSepIdx = sShortDate.IndexOf(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, nSepIdx + 1)
                    If nSepIdx > 0 Then
                        sShortDate = sShortDate.Substring(0, nSepIdx) & " "
                    Else
                        sShortDate = ""
                    End If
                Else
                    sShortDate = ""
                End If

                ' Tick data gets the long time pattern; other intraday periodicities get the short
                ' one.
                If nPeriodicity = enuPeriodicity.enuPeriodTicks Then
                    FormatDate = sShortDate & Format(dDate, "long time")
                Else
                    FormatDate = sShortDate & Format(dDate, "short time")
                End If
            Else
                ' Non-intraday periodicities return the full short date, year included, with no
                ' time.
                FormatDate = sShortDate
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function FormatVolume(ByVal fVolume As Double) As String
        Dim sFilter As String = String.Empty

        Try
            ' Values up to and including 1000, and any negative value, print as whole numbers, so
            ' 1000 gives "1000" and not "1.0K".
            If (fVolume / 1000) <= 1 Then
                FormatVolume = Format(fVolume, "0")
                Exit Function
            End If
            If (fVolume / 1000000) < 1 Then
                ' Remote mode omits the space and drops the decimal once the integer part has two
                ' or more digits: 2500 gives "2.5K", 25000 gives "25K", and 9960 gives "10K"
                ' because 9.96 rounds to "10". Other modes always show one decimal after a space,
                ' as in "25.0 K". The text goes to TL as its %1 argument.
                If (goGlobals.Mode = enuMode.REMOTE_MODE) Then
                    FormatVolume = TL("%1K", IIf(Len(Format(fVolume / 1000, "0")) > 1, Format(fVolume / 1000, "0"), Format(fVolume / 1000, "0.0"))) '1K = 1 thousand
                Else
                    FormatVolume = TL("%1 K", Format(fVolume / 1000, "0.0")) '1K = 1 thousand
                End If
            Else

                ' One million and up follows the same split with M, so 3,400,000 gives "3.4M" in
                ' remote mode and "3.4 M" otherwise.
                If (goGlobals.Mode = enuMode.REMOTE_MODE) Then
                    FormatVolume = TL("%1M", IIf(Len(Format(fVolume / 1000000, "0")) > 1, Format(fVolume / 1000000, "0"), Format(fVolume / 1000000, "0.0"))) '1M = 1 million
                Else
                    FormatVolume = TL("%1 M", Format(fVolume / 1000000, "0.0")) '1M = 1 million
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function FormatNumberEx(ByVal fNumber As Single) As String
        '** formats given number into something as short as possible yet
        '** still meaningfull, uses scientific notation if number cannot
        '** reasonably be displayed with 3 digits.

        '** ex. 0.1343221 -> 0.134  (3 decimal places are significant)
        '** ex. 1.1343221 -> 1.134  (3 decimal places are significant)
        '** ex. 10.6483847 -> 10.65  (2 decimal places are significant)
        '** ex. 100.7322 -> 100.7  (1 decimal place is significant)
        '** ex. 10000 -> 10K  (rounded to the nearest 1000)

        Dim sFilter As String = String.Empty

        Try
            Dim sFormat As String
            Dim sResult As String
            Dim sFormattedNumber As String
            Dim sKOrM As String

            ' Buckets by magnitude, so a negative number gets the same format as its positive
            ' counterpart; fewer decimals are shown as the integer part grows.
            If fNumber = 0 Then
                sFormat = "0"
            ElseIf Math.Abs(fNumber) < 0.001 Then
                ' Non-zero magnitudes under 0.001 use Format's scientific style, whose exponent is
                ' therefore always negative, e.g. 0.00012 gives "1.20E-04" before the shortening
                ' below.
                sFormat = "scientific"
            ElseIf Math.Abs(fNumber) < 10 Then
                sFormat = "0.000"
            ElseIf Math.Abs(fNumber) < 100 Then
                sFormat = "0.00"
            ElseIf Math.Abs(fNumber) < 1000 Then
                sFormat = "0.0"
            ElseIf Math.Abs(fNumber) < 10000 Then
                ' From 1000 up to 10000 no decimals are kept, so 1234.6 shows as "1235".
                sFormat = "0"
            Else
                ' Anything of 10000 or more is shown in whole thousands, even above a million:
                ' 123456 becomes "123K" and 2500000 becomes "2500K".
                sFormat = "0"
                fNumber = fNumber / 1000
                sKOrM = "K" 'in thousands
            End If

            ' sKOrM is still Nothing in every other branch, and concatenating Nothing adds no
            ' text.
            sFormattedNumber = Format(fNumber, sFormat) & sKOrM

            '** shorten the exponent of scientific notation by removing
            '** its leading 0 (E-04 -> E-4)
            sResult = Replace(sFormattedNumber, "E-0", "E-", 1, -1, CompareMethod.Text)

            FormatNumberEx = sResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function UniversalTime(ByVal dDate As Date) As Date
        Dim sFilter As String = String.Empty

        Try
            Dim dUniversalTime As Date

            ' ToUniversalTime treats Local and Unspecified kinds as local time and leaves a
            ' Utc-kind value unchanged.
            dUniversalTime = dDate.ToUniversalTime

            UniversalTime = dUniversalTime

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function RoundDateToSecond(ByVal dDate As Date) As Date
        Dim sFilter As String = String.Empty

        Try
            Dim dRoundedDate As Date

            ' Rebuilding from the components truncates rather than rounds, so 10:15:30.900 becomes
            ' 10:15:30; the new value's Kind is Unspecified whatever the input's Kind was.
            dRoundedDate = New Date(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)

            RoundDateToSecond = dRoundedDate

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    ''' <summary>
    ''' Each of these three instance wrappers passes its value straight to NumericToUS and returns
    ''' that text.
    ''' </summary>
    Function SingleToUSVB6(ByVal fValue As Single) As String
        Dim sFilter As String = String.Empty

        Try
            SingleToUSVB6 = NumericToUS(fValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Function DoubleToUSVB6(ByVal fValue As Double) As String
        Dim sFilter As String = String.Empty

        Try
            DoubleToUSVB6 = NumericToUS(fValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Function LongToUSVB6(ByVal nValue As Integer) As String
        Dim sFilter As String = String.Empty

        Try
            LongToUSVB6 = NumericToUS(nValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Sub ScaleCoordinates(ByRef tFromScale As tScale, ByVal bFromScaleIsLog As Boolean _
                   , ByRef tToScale As tScale, ByVal bToScaleIsLog As Boolean _
                   , ByVal fFromX As Single, ByVal fFromY As Single _
                   , ByRef fToX As Single, ByRef fToY As Single)
        Dim sFilter As String = String.Empty

        Try
            ' The target flag is checked first, so a logarithmic target always takes the
            ' exponential branch (bInverseLog True) and ignores the source flag; only a linear
            ' target looks at the source flag.
            If bToScaleIsLog = True Then
                '** convert to log scale
                ScaleLogCoordinates(True, tFromScale, tToScale, fFromX, fFromY, fToX, fToY)

            Else
                If bFromScaleIsLog = True Then
                    '** convert from log scale
                    ScaleLogCoordinates(False, tFromScale, tToScale, fFromX, fFromY, fToX, fToY)

                Else
                    '** convert linear-to-linear
                    ScaleLineairCoordinates(tFromScale, tToScale, fFromX, fFromY, fToX, fToY)

                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each axis on its own: to = toOrigin + (from - fromOrigin) * toSize / fromSize. From
    ''' origin (0,0) size (100,50) to origin (10,20) size (200,-100), the point (25,10) maps to
    ''' (60,0); a negative size flips that axis. A zero source width or height yields (0,0) instead
    ''' of dividing by zero.
    ''' </summary>
    Private Shared Sub ScaleLineairCoordinates(ByRef tFromScale As tScale, ByRef tToScale As tScale, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)

        Try
            If tFromScale.fWidth = 0 Or tFromScale.fHeight = 0 Then
                fToX = 0 : fToY = 0
                Exit Sub
            End If

            fToX = tToScale.fOriginX + (fFromX - tFromScale.fOriginX) * (tToScale.fWidth / tFromScale.fWidth)
            fToY = tToScale.fOriginY + (fFromY - tFromScale.fOriginY) * (tToScale.fHeight / tFromScale.fHeight)
        Catch ex As Exception
            ' On failure the point and both scales are logged before the exception is rethrown to
            ' the caller.
            Log("ScaleCoordinates: " & fFromX & "; " & fFromY)
            Log(tFromScale.fOriginX & "; " & tFromScale.fOriginY)
            Log(tFromScale.fWidth & "; " & tFromScale.fHeight)

            Log(tToScale.fOriginX & "; " & tToScale.fOriginY)
            Log(tToScale.fWidth & "; " & tToScale.fHeight)

            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' X is mapped linearly as in ScaleLineairCoordinates; only Y uses logarithms. With bInverseLog
    ''' False the source Y is a value whose natural log is spread linearly over the target height.
    ''' With True the source Y is spread linearly in log space across the target range and then
    ''' exponentiated, so the two branches undo each other. There is no Try here, so exceptions
    ''' reach ScaleCoordinates' handler.
    ''' </summary>
    Private Shared Sub ScaleLogCoordinates(ByVal bInverseLog As Boolean, ByRef tFromScale As tScale, ByRef tToScale As tScale, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)
        Dim fPrecisionY As Single, fExpY As Single, fLogY As Single, fY1 As Single
        Const nInfinitePosition As Single = 1.0E+38

        If tFromScale.fWidth = 0 Or tFromScale.fHeight = 0 Then
            fToX = 0 : fToY = 0
            Exit Sub
        End If

        '** linear X conversion
        fToX = tToScale.fOriginX + (fFromX - tFromScale.fOriginX) * (tToScale.fWidth / tFromScale.fWidth)

        '** shift to have a gap between bottom and from origin based on the call being inversed log or
        '** non-inversed log.

        '** inits
        fY1 = tToScale.fOriginY
        ' Logs need positive inputs, so a target range starting below 1 is treated as if it
        ' started at 1. fPrecisionY records that shift (1 - origin) and is subtracted at the end;
        ' it stays 0 when no shift applies.
        If tToScale.fOriginY < 1 Then
            fPrecisionY = 1 - tToScale.fOriginY
            fY1 = 1
        End If

        ' If the range still drops below 1 because of a negative height, it is raised by the
        ' height's magnitude too, so both ends stay at or above 1.
        If fY1 + tToScale.fHeight < 1 Then
            fPrecisionY = fPrecisionY + Math.Abs(tToScale.fHeight)
            fY1 = fY1 + Math.Abs(tToScale.fHeight)
        End If
        '** shift from origin accordingly to have identical 'from' behaviour
        '** (orientation within object)
        fLogY = tFromScale.fOriginY
        ' The source range gets the same treatment, but here the shift goes into fFromY itself,
        ' since only the target result has to be restored afterwards.
        If fLogY < 1 Then
            fFromY = fFromY + 1 - tFromScale.fOriginY
            fLogY = 1
        End If
        If fLogY + tFromScale.fHeight < 1 Then
            fFromY = fFromY + Math.Abs(tFromScale.fHeight)
            fLogY = fLogY + Math.Abs(tFromScale.fHeight)
        End If


        ' Example: from origin 0 height 200 to origin 1 height 99. The source shift makes fLogY 1
        ' and turns fFromY 100 into 101, so fExpY = ln 100 * (101 - 1) / 200 = 2.303 and fToY =
        ' 10.
        If bInverseLog Then
            fExpY = Math.Log(Math.Abs(fY1)) + (Math.Log(Math.Abs(fY1 + tToScale.fHeight)) - Math.Log(Math.Abs(fY1))) * (fFromY - fLogY) / tFromScale.fHeight
            ' An fExpY above 85 returns the fixed 1.0E+38, near the top of Single's range, instead
            ' of calling Exp; below -95 the result is 0.
            If fExpY > 85 Then
                fToY = nInfinitePosition 'positive infinity
            ElseIf fExpY < -95 Then
                fToY = 0
            Else
                fToY = Math.Exp(fExpY)
            End If
        Else
            '** handle special position, prepare for positive lower Y-scale
            If fFromY = 0 And tFromScale.fHeight >= 0 Then
                ' A source Y of exactly 0 after the shift would make the log undefined, so it is
                ' moved to the bottom of the source range: fLogY, or fLogY + height when the
                ' height is negative. Example: from origin 1 height 99 to origin 0 height 200, the
                ' target shift gives fY1 1 and fPrecisionY 1, and Y 10 maps to 1 + ln 10 * 200 /
                ' ln 100 - 1 = 100, halfway up.
                fFromY = fLogY
            ElseIf fFromY = 0 And tFromScale.fHeight < 0 Then
                fFromY = fLogY + tFromScale.fHeight
            End If

            '** handle conversion
            fToY = fY1 + (Math.Log(Math.Abs(fFromY)) - Math.Log(Math.Abs(fLogY))) * tToScale.fHeight / (Math.Log(Math.Abs(fLogY + tFromScale.fHeight)) - Math.Log(Math.Abs(fLogY)))
        End If

        '** remove the vertical shift that was added earlier
        fToY = fToY - fPrecisionY
    End Sub

    ''' <summary>
    ''' Fills all four fields of the caller's tScale. Negative sizes are accepted, and the scaling
    ''' routines treat them as reversed axes.
    ''' </summary>
    Shared Sub SetScale(ByRef tScaleNew As tScale _
                      , ByVal fX As Single, ByVal fY As Single _
                      , ByVal fWidth As Single, ByVal fHeight As Single)
        Dim sFilter As String = String.Empty

        Try
            tScaleNew.fOriginX = fX
            tScaleNew.fOriginY = fY

            tScaleNew.fWidth = fWidth
            tScaleNew.fHeight = fHeight

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Sub

    Shared Function RunningInIDE() As Boolean
        Dim sFilter As String = String.Empty

        Try
            ' Always reports False; no environment check is made.
            RunningInIDE = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function GetModifierKeys() As enuKeyMasks
        Dim sFilter As String = String.Empty
        Dim nKeyMask As enuKeyMasks

        Try
            ' Builds a flag set starting from 0. Alt is assigned directly because nothing is set
            ' yet, then Ctrl and Shift are ORed in; no modifier down gives 0.
            If My.Computer.Keyboard.AltKeyDown Then
                nKeyMask = enuKeyMasks.enuAltMask
            End If

            If My.Computer.Keyboard.CtrlKeyDown Then
                nKeyMask = nKeyMask Or enuKeyMasks.enuCtrlMask
            End If

            If My.Computer.Keyboard.ShiftKeyDown Then
                nKeyMask = nKeyMask Or enuKeyMasks.enuShiftMask
            End If

            GetModifierKeys = nKeyMask

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Shared Function GetMouseButton(ByVal nEventMouseButtons As MouseButtons) As enuMouseButtons
        '** combined VB6 and VB.Net conversion function
        Dim sFilter As String = String.Empty
        Dim nMouseButton As enuMouseButtons

        Try
            ' Each test is an equality, so only a value holding exactly one of Left, Middle or
            ' Right maps to a flag; None, the X buttons or a combination of buttons give 0.
            If nEventMouseButtons = MouseButtons.Left Then
                nMouseButton = enuMouseButtons.enuLeftButton
            End If

            If nEventMouseButtons = MouseButtons.Middle Then
                nMouseButton = nMouseButton Or enuMouseButtons.enuMiddleButton
            End If

            If nEventMouseButtons = MouseButtons.Right Then
                nMouseButton = nMouseButton Or enuMouseButtons.enuRightButton
            End If

            GetMouseButton = nMouseButton

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Public Function AvailableMemory() As Integer
        Dim sFilter As String = String.Empty

        Try
            Dim mem As ULong

            ' AvailablePhysicalMemory is in bytes; integer division by &H100000 converts it to
            ' whole MiB, e.g. 8 GiB gives 8192.
            mem = My.Computer.Info.AvailablePhysicalMemory

            'Handle large available memory (I.E the debugger when it is off)
            AvailableMemory = CInt(CLng(mem) \ &H100000L)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Public Function ConsumedMemory() As Integer
        Dim sFilter As String = String.Empty

        ' The process working set in bytes is converted to whole MiB the same way, so 900 MiB of
        ' working set reports 900.
        Try
            'Handle large consumed memory (I.E the debugger when it is off)
            ConsumedMemory = CInt(My.Application.Info.WorkingSet \ &H100000L)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    Public Function RunningLowOnMemory(ByVal bForceGC As Boolean, ByRef nAvailable As Integer,
                ByRef nConsumed As Integer) As Boolean

        '** make sure we run at least a reasonable amount of free memory
        Dim sFilter As String = String.Empty

        Try
            ' An optional full collection, with finalizers drained, runs first so memory already
            ' freed shows up in both readings.
            If bForceGC Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If

            ' Both readings are handed back through the ByRef parameters whatever the verdict.
            nAvailable = AvailableMemory()
            nConsumed = ConsumedMemory()

            ' Low means under 200 MiB available or over 800 MiB consumed: 150 available with 500
            ' consumed gives True, and 300 with 700 gives False.
            RunningLowOnMemory = Not (nAvailable >= 200 And nConsumed <= 800)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

End Class
