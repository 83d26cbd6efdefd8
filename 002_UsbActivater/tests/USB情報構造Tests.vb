Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class USB情報構造Tests

    <Fact>
    Public Sub 記録は登録簿ごと直列化して読み戻せる()
        Dim info As New USB情報構造()
        info.USB商品名 = "KEY-01"
        info.USB製造情報 = "maker"
        info.USBドライブ容量 = 8000000000L
        info.USB署名 = "sig"
        info.情報ファイルサイズ = 4096
        info.ボリューム番号 = "1A2B-3C4D"
        info.使用ライセンス数 = 2
        info.契約ライセンス数 = 5
        info.使用期限日 = New Date(2027, 3, 31)
        info.使用月数 = 12
        info.チャージ本数 = 3
        ' Filling slots 0 and 100 checks that both ends of the 101-slot register survive the round
        ' trip, while slots 1 and 99 must come back as Nothing.
        info(0) = New ライセンス管理簿構造()
        info(100) = New ライセンス管理簿構造()

        Dim formatter As New BinaryFormatter()
        Dim back As USB情報構造
        Using stream As New MemoryStream()
            formatter.Serialize(stream, info)
            ' The stream must be rewound to position 0, or Deserialize would start reading at the
            ' end of the bytes just written.
            stream.Position = 0
            back = CType(formatter.Deserialize(stream), USB情報構造)
        End Using

        Assert.Equal("KEY-01", back.USB商品名)
        Assert.Equal("maker", back.USB製造情報)
        Assert.Equal(8000000000L, back.USBドライブ容量)
        Assert.Equal("sig", back.USB署名)
        Assert.Equal(4096L, back.情報ファイルサイズ)
        Assert.Equal("1A2B-3C4D", back.ボリューム番号)
        Assert.Equal(2, back.使用ライセンス数)
        Assert.Equal(5, back.契約ライセンス数)
        Assert.Equal(New Date(2027, 3, 31), back.使用期限日)
        Assert.Equal(12, back.使用月数)
        Assert.Equal(3L, back.チャージ本数)
        Assert.IsType(Of ライセンス管理簿構造)(back(0))
        Assert.IsType(Of ライセンス管理簿構造)(back(100))
        Assert.Null(back(1))
        Assert.Null(back(99))
    End Sub

    <Fact>
    Public Sub 範囲外の要素番号は例外()
        Dim info As New USB情報構造()
        ' Valid indexes are 0 through 100. Both 101 and -1 must throw, and the setter must reject
        ' 101 as well as the getter.
        Assert.Throws(Of IndexOutOfRangeException)(Function() info(101))
        Assert.Throws(Of IndexOutOfRangeException)(Function() info(-1))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() info(101) = New ライセンス管理簿構造())
    End Sub

    <Fact>
    Public Sub 期限日リストは出現回数の多い順_同数は期限日数の少ない順()
        Dim list As New List(Of 期限日リスト構造)
        ' Traced through the sort, (20,5) and (10,5) come first, tied on count, with 10 before 20
        ' because fewer days wins the tie. Then come (30,2) and (5,1), so 5 days sorts last
        ' despite being the smallest day count.
        For Each pair In {New Integer() {30, 2}, New Integer() {20, 5}, New Integer() {10, 5}, New Integer() {5, 1}}
            list.Add(New 期限日リスト構造 With {.期限日数 = pair(0), .出現回数 = pair(1)})
        Next
        list.Sort(New 期限日リストデータ規則())

        Assert.Equal(New Integer() {10, 20, 30, 5}, list.ConvertAll(Function(e) e.期限日数).ToArray())
        Assert.Equal(New Integer() {5, 5, 2, 1}, list.ConvertAll(Function(e) e.出現回数).ToArray())
    End Sub

End Class
