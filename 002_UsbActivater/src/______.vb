''' <summary>
''' Expiry-date entry with its day count and occurrence count, plus a comparer ranking entries.
''' </summary>
Public Class 期限日リスト構造
    Public 期限日Date As Date
    Public 期限日数 As Integer
    Public 出現回数 As Integer
End Class

Public Class 期限日リストデータ規則
    Implements System.Collections.Generic.IComparer(Of 期限日リスト構造)

    Public Function Compare(ByVal 元 As 期限日リスト構造, ByVal 先 As 期限日リスト構造) As Integer Implements System.Collections.Generic.IComparer(Of 期限日リスト構造).Compare
        ' Higher 出現回数 sorts first, and ties go to the smaller 期限日数.
        Dim result As Integer = 先.出現回数 - 元.出現回数
        If result = 0 Then
            result = 元.期限日数 - 先.期限日数
        End If
        Return result
    End Function

End Class
