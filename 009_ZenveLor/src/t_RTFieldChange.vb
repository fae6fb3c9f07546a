Imports System.Runtime.InteropServices

<Guid("A5B1D8EA-2E52-4608-BD15-DB90CEB91B2C")>
Public Structure t_RTFieldChange
   Dim nNumFields As Short
   Dim anFields() As enuField
   ''' <summary>
   ''' Values marshal as a SAFEARRAY of VARIANTs, so each slot may hold a different type.
   ''' </summary>
   <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_VARIANT)>
   Dim aoValues() As Object
   <MarshalAs(UnmanagedType.VariantBool)> Dim bCorrection As Boolean 'Some values come in the same tick.  This is to say if the values sent are to be considered corrections or deltas.
End Structure
