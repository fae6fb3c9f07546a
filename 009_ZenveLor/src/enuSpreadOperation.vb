''' <summary>
''' Ways to combine two operands; the AB and BA suffixes set the operand order.
''' </summary>
Public Enum enuSpreadOperation
   None
   Addition 'EnumIndex + EnumIndex
   SubtractionAB
   SubtractionBA
   Multiplication
   DivisionAB
   DivisionBA
End Enum
