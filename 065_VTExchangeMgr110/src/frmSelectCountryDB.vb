Option Strict Off
Option Explicit On
Imports ZenveLor.modOTError
Partial Friend Class frmSelectCountryDB
	Inherits System.Windows.Forms.Form
	
	Private msCountry As String
	
	''' <summary>
	''' Dir in SelectCountry spells this folder out literally, so both must name the same folder.
	''' </summary>
	Const msSymbolsDBSubDir As String = "\Lists\"
	Const msSymbolsDBName As String = "Symbols32.vtd"
	
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	
	''' <summary>
	''' sCountry is passed in and out; it keeps its value on Cancel, when nothing is selected, or
	''' when the database is missing.
	''' </summary>
	Public Sub SelectCountry(ByRef sCountry As String)
		
		' This subroutine will present a dialogbox with
		' the names of all countries in the system (a
		' country is defined as a name of 2 letters or
		' numbers created as a subdirectory of the list
		' directory.
		' Selection of country will not change the user
		' database. (This is an entirely separate database
		' that the user has to define in the ODEM setup program.)
		
		Dim i As Integer
		'Clear countries list
		cmbCountries.Items.Clear()
		
		Dim sDir As String
		
		' Dir with the directory attribute also returns plain files, so each entry is checked
		' again below.
		sDir = Dir(VelnoMex.modAppUtils.AppPath & "\Lists\*", FileAttribute.Directory)
		Do While Len(sDir) > 0
			If sDir <> "." And sDir <> ".." And Len(sDir) = 2 Then
				'Check if it s a directory
				If (modTradePeriodUtils.SafeGetAttr(VelnoMex.modAppUtils.AppPath & msSymbolsDBSubDir & sDir) And FileAttribute.Directory) = FileAttribute.Directory Then
					'Add country name
					cmbCountries.Items.Add((sDir))
				End If
			End If
			' Continues the enumeration started above.
			sDir = Dir()
		Loop 
		
		'Check if the previous selection exists
		For i = 0 To cmbCountries.Items.Count - 1
			' The match ignores case; with no match nothing is preselected.
			If StrComp(CStr(cmbCountries.Items(i)), sCountry, CompareMethod.Text) = 0 Then
				cmbCountries.SelectedIndex = i
				Exit For
			End If
		Next 
		
		'Store the selected country
		msCountry = sCountry
		
		'Allow user change
		Me.ShowDialog()
		
		'Return selected country
		sCountry = msCountry
		
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sEx As String = String.Empty

        Try

            '************************************************

            Me.Close()

            '************************************************

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sEx, True)

        End Try
    End Sub
	
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sEx As String = String.Empty

        Try

            '************************************************

            Dim sDir As String

            ' An empty selection leaves the previous country in place.
            If Len(cmbCountries.Text) = 2 Then
                sDir = VelnoMex.modAppUtils.AppPath & msSymbolsDBSubDir & cmbCountries.Text

                ' US is accepted without checking for a symbols database.
                If StrComp(cmbCountries.Text, "US", CompareMethod.Text) = 0 OrElse (System.IO.Directory.Exists(sDir) AndAlso System.IO.File.Exists(sDir & "\" & msSymbolsDBName)) Then
                    msCountry = UCase(cmbCountries.Text)
                Else
                    ' The form still closes afterwards and the previous country is returned.
                    MsgBox("Country specific symbols database not found!" & ControlChars.NewLine & vbTab & sDir, MsgBoxStyle.Exclamation, "Invalid database")

                End If
            End If

            Me.Close()
            '************************************************

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sEx, True)

        End Try
    End Sub

End Class
