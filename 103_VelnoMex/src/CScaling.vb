Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

Public Class CScaling

    Public Shared Sub ConvertCoordinates(ByVal tScale As TypeUserScale, ByVal bFromUserCoordinates As Boolean, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            If bFromUserCoordinates Then
                'From dot to unit.
                ScaleCoordinates(tScale.tUserScale, tScale.bLogScale, tScale.tDevScale, False, fFromX, fFromY, fToX, fToY)
            Else
                'From unit to dot.
                ScaleCoordinates(tScale.tDevScale, False, tScale.tUserScale, tScale.bLogScale, fFromX, fFromY, fToX, fToY)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    Private Shared Sub ScaleCoordinates(ByRef tFromScale As tScale, ByVal bFromScaleIsLog As Boolean, ByRef tToScale As tScale, ByVal bToScaleIsLog As Boolean, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)
        'NOTE: Return in fTO (!) the new coordinates (X, Y) for the sample value given in fFROM (!)
        'NOTE: to scale from one scale to the other, simply SWAP the data sets around...

        'scale to log? from log?
        If bToScaleIsLog Then
            ScaleLogCoordinates(True, tFromScale, tToScale, fFromX, fFromY, fToX, fToY)
        ElseIf bFromScaleIsLog Then
            ScaleLogCoordinates(False, tFromScale, tToScale, fFromX, fFromY, fToX, fToY)
        Else
            ScaleLineairCoordinates(tFromScale, tToScale, fFromX, fFromY, fToX, fToY)
        End If

    End Sub

    Private Shared Sub ScaleLineairCoordinates(ByRef tFromScale As tScale, ByRef tToScale As tScale, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)

        'safety-catch for division by zero
        If tFromScale.fWidth = 0 Or tFromScale.fHeight = 0 Then
            fToX = 0
            fToY = 0
            Exit Sub
        End If

        'MODEL = model space 3D coordinate set (non-relative)
        'VIEW  = screen space 2D coordinate set (non-relative)
        'NDC   = screen space 2D coordinate set (relative, 0..1)
        'tFromScale.xOrigin and .yOrigin must be absolute, not relative ("left of AOI").

        fToX = tToScale.fOriginX + ((fFromX - tFromScale.fOriginX) * (tToScale.fWidth / tFromScale.fWidth))
        fToY = tToScale.fOriginY + ((fFromY - tFromScale.fOriginY) * (tToScale.fHeight / tFromScale.fHeight))

    End Sub


    Private Shared Sub ScaleLogCoordinates(ByVal bInverseLog As Boolean, ByRef tFromScale As tScale, ByRef tToScale As tScale, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)

        Dim fLogPointOfOrigin As Single, fFromYlogOriginTemp As Single, fFromYlogOrigin As Single
        Dim fLogTemp As Single


        'safety-catch for division by zero
        If tFromScale.fWidth = 0 Or tFromScale.fHeight = 0 Then
            fToX = 0
            fToY = 0
            Exit Sub
        End If

        fToX = tToScale.fOriginX + ((fFromX - tFromScale.fOriginX) * (tToScale.fWidth / tFromScale.fWidth))

        fLogPointOfOrigin = tToScale.fOriginY
        If tToScale.fOriginY < 1 Then
            'This means we have an x-axis scale with values smaller than 10^0 (=1)
            '15-11-2005
            fFromYlogOriginTemp = 1 - tToScale.fOriginY
            fLogPointOfOrigin = 1
        End If

        If fLogPointOfOrigin + tToScale.fHeight < 1 Then
            fFromYlogOriginTemp = fFromYlogOriginTemp + System.Math.Abs(tToScale.fHeight)
            fLogPointOfOrigin = fLogPointOfOrigin + System.Math.Abs(tToScale.fHeight)
        End If

        'Make sure the fFromYlogOrigin is > 0 lest return positive offset values
        fFromYlogOrigin = tFromScale.fOriginY
        If fFromYlogOrigin < 1 Then
            '15-11-2005
            fFromY = fFromY + 1 - tFromScale.fOriginY
            fFromYlogOrigin = 1
        End If

        If fFromYlogOrigin + tFromScale.fHeight < 1 Then
            '15-11-2005: added
            fFromY = fFromY + System.Math.Abs(tFromScale.fHeight)
            fFromYlogOrigin = fFromYlogOrigin + System.Math.Abs(tFromScale.fHeight)
        End If

        If bInverseLog Then
            fLogTemp = CType(System.Math.Log(System.Math.Abs(fLogPointOfOrigin)) + (System.Math.Log(System.Math.Abs(fLogPointOfOrigin + tToScale.fHeight)) - System.Math.Log(System.Math.Abs(fLogPointOfOrigin))) * (fFromY - fFromYlogOrigin) / tFromScale.fHeight, Single)
            'ACHTUNG! VB recently implemented returning NaN as real results, rather then throwing exceptions. This means that all the scaling suddenly gave errors undiscovered until
            '        we experimented in the real thing with the VB exceptions like ElseIf CVErr(xToErr) = 11 Then where no exception was thrown but the scale just zoomed out...
            '        Therefore, remember these exceptions: CVErr(xlDivByZero), CVErr(xlOverflow), CVErr(xlInvalid), etc...
            'ACHTUNG! the real exceptions kicking in beneth Vb in case matlab is in use are system.domain, system.overflow or perhaps system.invalid cast (?), etc.
            'NOTE: BIG PROBLEM! When the screen does not even have the opportunity to update as the scale is way off-beat so that 'DoEvents' doesn't get called.
            '       This results in the machine staying put as if completely hung indeed
            'NOTE: (-95) = log(1 / 9.2234 E41) = max negative number we can display.
            '      And this is its natural exp() = tiny
            '      (85) = log(9.2234 E36) = max positive number we can display.
            '      And this is its natural exp() = huge
            If fLogTemp > 85 Then
                fToY = 1.0E+38! 'MAX_HUGE
            ElseIf fLogTemp < -95 Then
                fToY = 0
            Else
                fToY = CType(System.Math.Exp(fLogTemp), Single)
            End If
        Else
            'Prevent division by zero errors
            '18-9-2006: added..  bugfix
            If fFromY = 0 And tFromScale.fHeight >= 0 Then
                fFromY = fFromYlogOrigin
            ElseIf fFromY = 0 And tFromScale.fHeight < 0 Then
                fFromY = fFromYlogOrigin + tFromScale.fHeight
            End If

            fToY = CType((fLogPointOfOrigin + ((((System.Math.Log(System.Math.Abs(fFromY)) - System.Math.Log(System.Math.Abs(fFromYlogOrigin)))) * tToScale.fHeight) / (System.Math.Log(System.Math.Abs(fFromYlogOrigin + tFromScale.fHeight)) - System.Math.Log(System.Math.Abs(fFromYlogOrigin))))), Single)
        End If

        fToY = fToY - fFromYlogOriginTemp

    End Sub

End Class
