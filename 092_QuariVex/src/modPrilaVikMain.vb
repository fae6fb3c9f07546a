' Holds a module of program-wide constants and shared public fields, plus the TypeIVParams
' structure that stores a set of Single values and reads, writes, sizes and compares them. The
' structure's record layout depends on the price type: six values are always present, and fVolSum
' and fOISum are added only for enuOptionableStatsV2. ToBinary, FromBinary and Size must agree on
' that layout, so a record written under one price type has to be read back under the same one.
' Each structure method catches only the exceptions that modOTError.FilterNativeException accepts,
' logs them, and then returns the type's default value.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Imports VB = Microsoft.VisualBasic
Imports ZenveLor.modOTError
Imports VTVendorUtils110.CVendorsUtils
Imports System.IO
Imports System.Runtime.InteropServices

Imports ZenveLor.Conversion
Imports ZenveLor.IOTDatabase
Imports ZenveLor

Public Module modPrilaVikMain

#Region " Vars "
  Friend Const PROJECT_NAME As String = "DataFeed"
  Friend Const PROJECT_NAME_SHORT As String = "PrilaVik"
  Friend Const PROJECT_NAMESPACE As String = "QuariVex"
  Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\PrilaVik.snk"

  'all vendors database
  'OMNI: Added path for the Dll to be differentiated.
  Friend Const VENDORSDATABASE$ = "\Dlls\Vendors.otd"

  Friend Const INDEXTRANSLATIONID As String = "PrilaVik"
  Friend Const VENDORTRANSLATIONID As String = "11"
  Friend Const VENDORTRANSLATIONIDFUTURES As String = "14"

  ''' <summary>
  ''' Both INI paths also start with a backslash, following the same joining rule as
  ''' VENDORSDATABASE.
  ''' </summary>
  Friend Const WEBINI As String = "\Database\VTWeb.INI"
  Friend Const INI_DB = "\VT.otd"
  Friend Const INI_TABLE = "INI"

  Public gsRootPath As String
  Public gsPath As String

  Public goDPMgr As IOTDPMgr

  Public goIndiLib As CIndicatorLibBase

  Friend mnConnectionHandle As Integer
  Public gnAppWindow As IntPtr           'The window handle of .NET 
  Public gnFLAppWindow As IntPtr 'COMPONENT: Gets the window handle of ADVFEED3 
  Public gbServerScans As Boolean        'Server Scans flag, see COSMgmt!!

  Public gsAdminMessageTitle As String = ""
  Public gsAdminMessageText As String = ""

  Public goSymbolListManager As CSymbolListManager
  Public goGroupsManager As CCustomGroupManager
  Public goOmniVestManager As COmniVestAccountsManager

  ''' <summary>
  ''' NoRecursion means a thread that asks for this lock while already holding it gets a
  ''' LockRecursionException instead of entering again.
  ''' </summary>
  Friend goCheckEntitlementsLock As New Threading.ReaderWriterLockSlim(Threading.LockRecursionPolicy.NoRecursion)
#End Region

#Region " Friend Vars "
  Friend gbAdminMsgSaved As Boolean
  Friend moTranslation As CVendorsUtils
  Friend mnTranslation As Integer
  Friend gctlOmniScans As ctlOmniScans  '/ Reference to both OmniScans and OmniScansV2 controls.
  Friend goSecurity As CSecurity
  Friend goSignalWatch As IOTSignalWatch
#End Region

  Friend Const gsNEWLINE As String = vbCrLf
  Friend Const gsNEWLINE2 As String = vbCrLf & vbCrLf
  Friend Const gsBACKSLASH As String = "\"

  ''' <summary>
  ''' Starts a new line in an XML file and indents it by nLevel tabs.
  ''' </summary>
  Friend Sub XMLNewLine(ByVal oWriter As System.Xml.XmlTextWriter, ByVal nLevel As Integer)
    ' vbTab(0) takes the tab character from the string, and New String repeats it nLevel times;
    ' for example, nLevel 2 writes CRLF followed by two tabs, nLevel 0 writes only CRLF, and a
    ' negative nLevel raises ArgumentOutOfRangeException.
    oWriter.WriteWhitespace(vbCrLf & New String(vbTab(0), nLevel))
  End Sub


End Module

  ''' <summary>
  ''' The field order below is the binary order, so adding or reordering a field means changing
  ''' ToBinary, FromBinary, Size and both CompareTo methods together.
  ''' </summary>
  Public Structure TypeIVParams
  Implements IComparable

  Public fIVA As Single
  Public fIVB As Single
  Public fIVC As Single
  Public fIVD As Single
  Public fIVE As Single
  Public fIVAvg As Single '/ NSKEY4 has IVRange
  Public fVolSum As Single
  Public fOISum As Single

  '/  Returns True when all the fields on this structure are empty.
      Public Function IsEmpty(ByVal nPriceType As modPrilaVikStorage.enuPriceType) As Boolean

    Dim sNativeInfo As String = String.Empty
    Try
          ' For V2 all eight fields must be zero; for any other price type the two sums are
          ' ignored, so a record whose only nonzero values are the sums still counts as empty.
          If nPriceType = modPrilaVikStorage.enuPriceType.enuOptionableStatsV2 Then
              Return (fIVA = 0 AndAlso fIVB = 0 AndAlso fIVC = 0 AndAlso fIVD = 0 AndAlso fIVE = 0 AndAlso fIVAvg = 0 AndAlso fVolSum = 0 AndAlso fOISum = 0)
          Else
              Return (fIVA = 0 AndAlso fIVB = 0 AndAlso fIVC = 0 AndAlso fIVD = 0 AndAlso fIVE = 0 AndAlso fIVAvg = 0)
          End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Reads exactly the values ToBinary writes and in the same order, so the reader must sit at the
  ''' start of a record written with the same price type. For non-V2 types the two sums are not read
  ''' and keep whatever values they already held.
  ''' </summary>
  Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As modPrilaVikStorage.enuPriceType)

    Dim sNativeInfo As String = String.Empty
    Try
          fIVA = oBin.ReadSingle
          fIVB = oBin.ReadSingle
          fIVC = oBin.ReadSingle
          fIVD = oBin.ReadSingle
          fIVE = oBin.ReadSingle
          fIVAvg = oBin.ReadSingle

          ' Only V2 records carry the two extra Singles; reading them for other types would
          ' consume the next record's first bytes.
          If nPriceType = modPrilaVikStorage.enuPriceType.enuOptionableStatsV2 Then
              fVolSum = oBin.ReadSingle
              fOISum = oBin.ReadSingle
          End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As modPrilaVikStorage.enuPriceType)

    Dim sNativeInfo As String = String.Empty
    Try
          oBin.Write(fIVA)
          oBin.Write(fIVB)
          oBin.Write(fIVC)
          oBin.Write(fIVD)
          oBin.Write(fIVE)
          oBin.Write(fIVAvg)

          ' These two writes make a V2 record 8 bytes longer than the others, which Size accounts
          ' for.
          If nPriceType = modPrilaVikStorage.enuPriceType.enuOptionableStatsV2 Then
              oBin.Write(fVolSum)
              oBin.Write(fOISum)
          End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

      Public Shared Function Size(ByVal nPriceType As modPrilaVikStorage.enuPriceType) As Integer

    Dim sNativeInfo As String = String.Empty
    Try
          ' Len of a Single is 4 bytes, so a V2 record is 8 * 4 = 32 bytes and any other record is
          ' 6 * 4 = 24 bytes, matching the 4-byte Singles BinaryWriter writes.
          If nPriceType = modPrilaVikStorage.enuPriceType.enuOptionableStatsV2 Then
              Return 8 * Len(New Single())
          Else
              Return 6 * Len(New Single())
          End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

      '/     Compares parameter by parameter.  Uses the Math.Round function with param nDecimals
      '/     to compare both values.
      Public Function CompareTo(ByVal tParams As TypeIVParams, ByVal nPriceType As modPrilaVikStorage.enuPriceType, ByVal nDecimals As Integer) As Integer

    Dim sNativeInfo As String = String.Empty
    Try
          Dim nRet As Integer

          ' Fields are compared in declaration order, and the first one that differs after
          ' rounding decides the result. For example, with nDecimals 2, the values 0.2541 and
          ' 0.2549 both round to 0.25 and count as equal, so the comparison moves on to fIVB.
          ' Math.Round uses round-half-to-even by default.
          nRet = (System.Math.Round(fIVA, nDecimals).CompareTo(System.Math.Round(tParams.fIVA, nDecimals)))
          If nRet <> 0 Then Return nRet

    nRet = (System.Math.Round(fIVB, nDecimals).CompareTo(System.Math.Round(tParams.fIVB, nDecimals)))
          If nRet <> 0 Then Return nRet

    nRet = (System.Math.Round(fIVC, nDecimals).CompareTo(System.Math.Round(tParams.fIVC, nDecimals)))
          If nRet <> 0 Then Return nRet

          nRet = (System.Math.Round(fIVD, nDecimals).CompareTo(System.Math.Round(tParams.fIVD, nDecimals)))
          If nRet <> 0 Then Return nRet

          nRet = (System.Math.Round(fIVE, nDecimals).CompareTo(System.Math.Round(tParams.fIVE, nDecimals)))
          If nRet <> 0 Then Return nRet

          nRet = (System.Math.Round(fIVAvg, nDecimals).CompareTo(System.Math.Round(tParams.fIVAvg, nDecimals)))
          If nRet <> 0 Then Return nRet

          ' The sums take part only for V2, which matches the fields that IsEmpty and the binary
          ' layout use for that type.
          If nPriceType = modPrilaVikStorage.enuPriceType.enuOptionableStatsV2 Then
              nRet = (System.Math.Round(fVolSum, nDecimals).CompareTo(System.Math.Round(tParams.fVolSum, nDecimals)))
              If nRet <> 0 Then Return nRet

              nRet = (System.Math.Round(fOISum, nDecimals).CompareTo(System.Math.Round(tParams.fOISum, nDecimals)))
              If nRet <> 0 Then Return nRet
          End If

          Return 0

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function


      ''' <summary>
      ''' Unlike the rounding overload, this one compares raw values and always includes both sums,
      ''' whatever the price type. Two records that compare equal after rounding can therefore still
      ''' differ here.
      ''' </summary>
      Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

    Dim sNativeInfo As String = String.Empty
    Try
          Dim nRet As Integer
          ' An argument that is not a TypeIVParams makes this cast throw, so the exception filter
          ' decides whether that is logged and 0 is returned.
          Dim t As TypeIVParams = CType(obj, TypeIVParams)

          nRet = fIVA.CompareTo(t.fIVA)
          If nRet <> 0 Then Return nRet

          nRet = fIVB.CompareTo(t.fIVB)
          If nRet <> 0 Then Return nRet

          nRet = fIVC.CompareTo(t.fIVC)
          If nRet <> 0 Then Return nRet

          nRet = fIVD.CompareTo(t.fIVD)
          If nRet <> 0 Then Return nRet

          nRet = fIVE.CompareTo(t.fIVE)
          If nRet <> 0 Then Return nRet

          nRet = fIVAvg.CompareTo(t.fIVAvg)
          If nRet <> 0 Then Return nRet

          nRet = fVolSum.CompareTo(t.fVolSum)
          If nRet <> 0 Then Return nRet

          nRet = fOISum.CompareTo(t.fOISum)
          If nRet <> 0 Then Return nRet

          Return 0

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '/  Methods --------------------------------------------------------------------------------
  Public Overrides Function ToString() As String

    Dim sNativeInfo As String = String.Empty
    Try
          ' The labels VolAvg and OIAvg print fVolSum and fOISum, and the "G" format gives the
          ' shortest general form of each value. All eight fields are printed even for non-V2
          ' records, where the sums may be zero or left over from an earlier read.
          Return String.Format("IVA={0},IVB={1},IVC={2},IVD={3},IVE={4},IVAvg={5},VolAvg={6},OIAvg={7}", _
                               Format(fIVA, "G"), _
                               Format(fIVB, "G"), _
                               Format(fIVC, "G"), _
                               Format(fIVD, "G"), _
                               Format(fIVE, "G"), _
                               Format(fIVAvg, "G"), _
                               Format(fVolSum, "G"), _
                               Format(fOISum, "G"))

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function


End Structure
