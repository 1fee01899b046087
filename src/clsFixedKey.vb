'固定キーの変換
Public Class clsFixedKey

    '物件番号にエディション記号を付ける ("123" → "B123")
    Public Function GetBukkenNoAdd(ByVal BukkenNo As String) As String
        ' The symbol is prefixed with no check on the input, so an empty number gives just the
        ' symbol.
        Return clsMailCreate.Edition_Symbol & BukkenNo
    End Function

    '西暦築年月 (yyyy/MM、月 00 は年のみ) から今日までの築年数 (満年数)
    '日付でない場合は空文字
    Public Function ConvChikunen(ByVal strDate As String, ByVal strBefore As String, ByVal strAfter As String) As String
        Dim Years As Long
        If strDate Like "####/00" Then
            ' Month 00 means only the year is known, so the age is the difference of calendar
            ' years. For example, a year 20 below the current one gives 20.
            Years = Today.Year - CInt(Left(strDate, 4))
        ElseIf IsDate(strDate) Then
            ' DateDiff counts whole calendar months, and integer division by 12 gives full years.
            ' For example, 35 months gives 2 and 36 gives 3.
            Years = DateDiff(DateInterval.Month, CDate(strDate), Today) \ 12
        Else
            Return ""
        End If
        Return strBefore & "築" & Years & "年" & strAfter
    End Function

End Class
