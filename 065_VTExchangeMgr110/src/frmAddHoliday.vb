' Dialog that collects one holiday, either a whole day or a partial day with start and end times,
' for a country and exchange, and passes it to the parent edit form's SaveHoliday. Initialize must
' run before the Add button is used, because it stores the parent, country and exchange that the
' save passes on. It also fills in today's date and the default times. Each handler sends
' exceptions that pass the native filter to LogError.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Friend Class frmAddHoliday

    ''' <summary>
    ''' Set by Initialize and passed unchanged to SaveHoliday by cmdAddHoliday_Click.
    ''' </summary>
    Private msCountry As String
    Private msExchange As String
    Private moParent As frmExchangeHolidayEdit

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub Initialize(ByVal oParent As frmExchangeHolidayEdit, ByVal sCountry As String, ByVal sExchange As String, ByVal dStartTime As Date, ByVal dEndTime As Date)

        moParent = oParent
        msCountry = sCountry
        msExchange = sExchange

        ' The time boxes start disabled to match an unchecked partial box, and
        ' chkPartial_CheckStateChanged turns them on and off after that.
        txtStartTime.Enabled = False
        txtEndTime.Enabled = False

        txtStartDate.Text = FormatDateTime(Now, DateFormat.ShortDate)
        txtStartTime.Text = dStartTime
        txtEndTime.Text = dEndTime
    End Sub

    Private Sub chkPartial_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPartial.CheckStateChanged

        Dim sNativeStackTrace As String = String.Empty

        Try

            If chkPartial.CheckState = System.Windows.Forms.CheckState.Checked Then
                txtStartTime.Enabled = True
                txtEndTime.Enabled = True
            Else
                txtStartTime.Enabled = False
                txtEndTime.Enabled = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeStackTrace As String = String.Empty

        Try
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    Private Sub cmdAddHoliday_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddHoliday.Click

        Dim sNativeStackTrace As String = String.Empty

        Dim dStartDateTime As Date
        Dim dEndDateTime As Date
        Dim pboPartial As Boolean

        Try

            If IsDate(txtStartDate.Text) Then

                ' Under Option Strict Off, the short-date string is converted back to a Date,
                ' which drops any time typed with the date and leaves midnight.
                dStartDateTime = FormatDateTime(txtStartDate.Text, DateFormat.ShortDate)
                ' 0.9993055555555556 days is 1439/1440 of a day, so a full-day holiday runs from
                ' 00:00 to 23:59 of the entered date.
                dEndDateTime = Date.FromOADate(dStartDateTime.ToOADate + 0.9993055555555556#)

                If chkPartial.CheckState = CheckState.Checked Then
                    If IsDate(txtStartTime.Text) And IsDate(txtEndTime.Text) Then
                        ' A time alone converts to a Date whose OADate is only a day fraction, so
                        ' adding it sets the time on the start date. For example, 09:30 adds about
                        ' 0.3958.
                        dStartDateTime = Date.FromOADate(dStartDateTime.ToOADate + CDate(txtStartTime.Text).ToOADate)
                        ' The entered end time replaces the 23:59 default on the same date.
                        dEndDateTime = Date.FromOADate(CDate(txtStartDate.Text).Date.ToOADate + CDate(txtEndTime.Text).ToOADate)
                        pboPartial = True
                    Else
                        MsgBox("A valid time must be entered for a partial holiday to be saved.", vbOKOnly + vbCritical, "Invalid Date")
                        ' Returns without saving and leaves the dialog open so the times can be
                        ' corrected.
                        Exit Sub
                    End If
                End If

                moParent.SaveHoliday(msCountry, msExchange, dStartDateTime, dEndDateTime, pboPartial)

            Else
                MsgBox("A valid date must be entered for a holiday to be saved.", vbOKOnly + vbCritical, "Invalid Date")
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

End Class
