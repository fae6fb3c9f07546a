' Holds the settings side of CNeuralNetwork: callback delegate signatures, the option
' enumerations, read/write properties over member fields, and SetCertainty, which records a
' training result. Every getter reads its field inside a Try whose Catch runs only when
' modOTError.FilterNativeException, given the native exception pointers, returns True. In that
' case the exception is logged with the managed stack trace and the text in sNativeInfo, and the
' getter returns its type's default value. Setters have no such wrapper. Option Strict Off lets
' callers pass wider numeric types to the Short and enum properties, so those conversions are
' checked only at run time.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CNeuralNetwork
    Implements ISerializable

    ''' <summary>
    ''' Callback signature carrying the current record index and a certainty array. The array
    ''' reference is passed ByVal, so a handler that changes elements changes the caller's data.
    ''' </summary>
    Public Delegate Sub BTRunEventHandler(ByVal lCurrentRecord As Integer, ByVal afCertainty() As Single)
    ''' <summary>
    ''' Callback signature for a two-part text message. Unlike the other two delegates, it carries
    ''' no record index.
    ''' </summary>
    Public Delegate Sub MessageEventHandler(ByVal sMessage1 As String, ByVal sMessage2 As String)
    ''' <summary>
    ''' Same shape as BTRunEventHandler, but with the record index only and no certainty values.
    ''' </summary>
    Public Delegate Sub OTRunEventHandler(ByVal lCurrentRecord As Integer)

    ''' <summary>
    ''' Enum members take implicit values from 0 in declaration order (enuBoth = 0, enuLong = 1,
    ''' enuShort = 2). Inserting or reordering members therefore changes the number behind each name
    ''' wherever these values are stored or compared as integers. The same holds for every enum
    ''' below.
    ''' </summary>
    Enum enuTrainFor
        enuBoth
        enuLong
        enuShort
    End Enum
    Enum enuNetworkType
        enuSymbol
        enuDate
        enuIndividual
    End Enum
    ''' <summary>
    ''' enuNone is 0, so a field of this type that was never set reads as no rescaling.
    ''' </summary>
    Enum enuRescaleMethod
        enuNone
        enuLinear
        enuZScore
    End Enum
    ''' <summary>
    ''' Fourteen targets, numbered 0 to 13 in declaration order. enuProfit is 0, so it is what an
    ''' unset field reads as.
    ''' </summary>
    Enum enuTargetType
        enuProfit
        enuAPR
        enuDirection
        enuSignalToNoise
        enuExcursion
        enuWildersRisk
        enuOmniLanguageFormula
        enuRange
        enuNetRange
        enuRangeSignChanges
        enuDirectionChanges
        enuHurstExponent
        enuTickProfit
        enuPositiveTickProfit
    End Enum
    ''' <summary>
    ''' Two members only; enuHyperbolicTangent is 0 and therefore the value of an unset field.
    ''' </summary>
    Enum enuTransferFunction
        enuHyperbolicTangent
        enuSigmoid
    End Enum
    ''' <summary>
    ''' Numbered enuDaily = 0 through enuBiyearly = 5. The enum itself enforces no relation between
    ''' these values and actual step lengths.
    ''' </summary>
    Enum enuDynamicStepType
        enuDaily
        enuWeekly
        enuMonthly
        enuQuarterly
        enuYearly
        enuBiyearly
    End Enum


    'These global variables are used for temporarily storing the values
    '  set in the form.  When the form is accessed, these values are
    '  by the form so that the user may examine them. The values are
    '  copied back in by the form after changes are accepted.

    Public Sub Quit(ByVal bStop As Boolean)
        ' Passed to FilterNativeException and appended to the logged message under the native-info
        ' heading. It starts empty so the message is still well formed if nothing is placed in it.
        Dim sNativeInfo As String = String.Empty

        Try
            mbQuit = bStop
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Err.Number and Err.Description are the Visual Basic error values set from ex when it
            ' is caught. The final False argument is passed identically in every handler of this
            ' class.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The getter returns through the property-name variable, so if the read faulted and was
    ''' caught, the result would be Nothing.
    ''' </summary>
    Public Property Path() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Path = msPath
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given, with no trimming, validation or check for Nothing.
            msPath = value
        End Set
    End Property

    Public Property TrainFor() As enuTrainFor
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                TrainFor = mnTrainFor
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As enuTrainFor)
            mnTrainFor = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, since no range check is made here; limits must be applied by
    ''' whatever reads mnPrecision.
    ''' </summary>
    Public Property Precision() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Precision = mnPrecision
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnPrecision = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ValidationSamples; setting one does not change the other.
    ''' </summary>
    Public Property Validation() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Validation = mbValidation
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbValidation = value
        End Set
    End Property

    ''' <summary>
    ''' Held as Single, so a non-integer value is kept as is rather than rounded.
    ''' </summary>
    Public Property ValidationSamples() As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ValidationSamples = mfValidationSamples
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Single)
            mfValidationSamples = value
        End Set
    End Property

    ''' <summary>
    ''' Like Validation, this flag is independent of GeneralizationSamples.
    ''' </summary>
    Public Property Generalization() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Generalization = mbGeneralization
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbGeneralization = value
        End Set
    End Property

    Public Property GeneralizationSamples() As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                GeneralizationSamples = mfGeneralizationSamples
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Single)
            mfGeneralizationSamples = value
        End Set
    End Property

    Public Property Automatic() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Automatic = mbAutomatic
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbAutomatic = value
        End Set
    End Property

    Public Property BackTest() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                BackTest = mbBackTest
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbBackTest = value
        End Set
    End Property

    ''' <summary>
    ''' No bound is enforced, so zero or negative values are stored unchanged.
    ''' </summary>
    Public Property BarsPriorTo() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                BarsPriorTo = mnBarsPriorTo
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnBarsPriorTo = value
        End Set
    End Property

    ''' <summary>
    ''' An unset field reads as Date's default value, DateTime.MinValue.
    ''' </summary>
    Public Property LastDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                LastDate = mdLastDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Date)
            mdLastDate = value
        End Set
    End Property

    ''' <summary>
    ''' Brackets are needed because Global is a Visual Basic keyword. After a dot, callers can write
    ''' the member name without them.
    ''' </summary>
    Public Property [Global]() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                [Global] = mbGlobal
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbGlobal = value
        End Set
    End Property

    ''' <summary>
    ''' Dynamic and DynamicStep are stored separately, so the step value is kept even while Dynamic
    ''' is False.
    ''' </summary>
    Public Property Dynamic() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Dynamic = mbDynamic
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbDynamic = value
        End Set
    End Property

    Public Property DynamicStep() As enuDynamicStepType
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                DynamicStep = mnDynamicStep
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As enuDynamicStepType)
            mnDynamicStep = value
        End Set
    End Property

    Public Property Cluster() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Cluster = mbCluster
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbCluster = value
        End Set
    End Property

    Public Property Discretize() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Discretize = mbDiscretize
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbDiscretize = value
        End Set
    End Property

    ''' <summary>
    ''' Short limits this to -32768 through 32767. With Option Strict Off, an Integer argument
    ''' converts implicitly and raises OverflowException at run time when out of range, before the
    ''' setter body runs. Zero and negative counts are not rejected here.
    ''' </summary>
    Public Property NumBins() As Short
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                NumBins = mnNumBins
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Short)
            mnNumBins = value
        End Set
    End Property

    ''' <summary>
    ''' No range check; zero or negative counts are stored unchanged.
    ''' </summary>
    Public Property NumIndividuals() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                NumIndividuals = mnNumIndividuals
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnNumIndividuals = value
        End Set
    End Property

    Public Property RescaleMethod() As enuRescaleMethod
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                RescaleMethod = mnRescaleMethod
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As enuRescaleMethod)
            mnRescaleMethod = value
        End Set
    End Property

    Public Property Manual() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Manual = mbManual
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbManual = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the epoch number and three certainty arrays in one call. The arrays are kept by
    ''' reference, not copied, so later changes the caller makes through the same arrays show up
    ''' here. Nothing is accepted and stored as is, and the array lengths are not compared.
    ''' </summary>
    Public Sub SetCertainty(ByVal nLastEpoch As Integer, ByVal afCertainty() As Single, ByVal afCertaintyVal() As Single, ByVal afCertaintyGen() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            mnLastEpoch = nLastEpoch
            mafCertainty = afCertainty
            mafCertaintyValidation = afCertaintyVal
            mafCertaintyGeneralization = afCertaintyGen
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
