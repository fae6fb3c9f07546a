' Defines the setting types used by the AI features: enumerations for model kind, measurement
' kind, binning method and signal direction, plus a bin-settings structure. TypeBinSettings holds
' the parameters for every binning method at once, so changing the method keeps the values of the
' others. Initialize fills defaults, and SetValues copies another instance field by field.
Imports ZenveLor
Imports System.Runtime.InteropServices

Public Class modAITypes

    Public Enum enuAIType
        enuNeuralNetwork = 0
        enuGeneticAlgorithm = 1
        enuFuzzyLogic = 2
        enuTradeScope = 3
    End Enum

    ''' <summary>
    ''' Values start at 1, unlike the other enumerations here, so a zero-initialized field holds no
    ''' named member.
    ''' </summary>
    Public Enum enuAIMeasurementType
        enuBinary = 1
        enuTrinary = 2
        enuContinuous = 3
        enuSystemMeas = 4
    End Enum

    Public Enum enuBinningMethod
        enuEqualSamples = 0
        enuEqualSize = 1
        enuCustomBoundaries = 2
    End Enum

    ''' <summary>
    ''' As a value type it is copied on assignment and when passed ByVal; SetValues writes another
    ''' instance's fields into this one.
    ''' </summary>
    Public Structure TypeBinSettings

        Public nBinningMethod As enuBinningMethod
        Public nNumBinsSamples As Integer
        Public fMinBin As Single
        Public fMaxBin As Single
        Public nNumBinsSize As Integer
        Public sCustomBoundaries As String

        ''' <summary>
        ''' Defaults are equal-samples binning with 5 bins, a 0 to 100 range with 5 equal-size bins,
        ''' and custom boundaries kept as the comma-separated text "20, 50, 80".
        ''' </summary>
        Public Sub Initialize()
            Const sPROC_NAME As String = "Initialize"
            Dim sNativeInfo As String = String.Empty

            Try
                nBinningMethod = enuBinningMethod.enuEqualSamples
                nNumBinsSamples = 5
                fMinBin = 0
                fMaxBin = 100
                nNumBinsSize = 5
                sCustomBoundaries = ("20, 50, 80")
            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' Copies all six fields, so this instance matches tBinSettings afterwards.
        ''' </summary>
        Public Sub SetValues(ByVal tBinSettings As TypeBinSettings)
            Const sPROC_NAME As String = "SetValues"
            Dim sNativeInfo As String = String.Empty

            Try
                nBinningMethod = tBinSettings.nBinningMethod
                nNumBinsSamples = tBinSettings.nNumBinsSamples
                fMinBin = tBinSettings.fMinBin
                fMaxBin = tBinSettings.fMaxBin
                nNumBinsSize = tBinSettings.nNumBinsSize
                sCustomBoundaries = tBinSettings.sCustomBoundaries
            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

    End Structure

    Public Enum enuAISignalType
        enuBoth = 0 'Outputs MUST be set contigious as Types are Ordered
        enuLong = 1
        enuShort = 2
    End Enum

End Class
