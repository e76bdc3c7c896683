Module NumericConverter
   Public Function ParseText(ByVal S As String) As Double
      ' Val reads only the leading numeric part and always uses a period as the decimal point,
      ' whatever the culture, so "12abc" gives 12 and text with no leading number gives 0.
      ParseText = Val(Replace(S, "E", "e"))
   End Function
   Public Function FromDouble(ByVal D As Double) As Double
      FromDouble = D
   End Function
   Public Function FromShort(ByVal I As Short) As Double
      FromShort = I
   End Function
   Public Function FromInt(ByVal I As Integer) As Double
      FromInt = I
   End Function
   Public Function FromLong(ByVal L As Long) As Double
      FromLong = L
   End Function
   Public Function FromSingle(ByVal S As Single) As Double
      FromSingle = S
   End Function
   Public Function ToDoubleValue(ByVal O As Object) As Double
      If TypeOf O Is String Then
         Return ParseText(CStr(O))
      ElseIf TypeOf O Is Double Then
         Return CDbl(O)
      ElseIf TypeOf O Is Byte Or TypeOf O Is SByte Or TypeOf O Is Short Or TypeOf O Is UShort Or TypeOf O Is Integer Or TypeOf O Is UInteger Or TypeOf O Is Long Or TypeOf O Is ULong Or TypeOf O Is Single Or TypeOf O Is Decimal Then
         Return CDbl(O)
      Else
         ' Nothing, Boolean, Date and any other unlisted type fall through to 0, the same result
         ' as unparseable text.
         Return 0
      End If
   End Function
End Module
