Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

' Usage: UsbActivater.Example FILE 期限日数:出現回数 ...
' Writes a USB key record to FILE, reads it back and prints it, then prints the pairs sorted.
Module Program

    ''' <summary>
    ''' Returns 2 when no FILE argument is given and 0 after a full run. A pair argument with no
    ''' colon or a non-numeric part throws out of Main instead of returning a code.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: UsbActivater.Example FILE 期限日数:出現回数 ...")
            Return 2
        End If

        Dim info As New USB情報構造()
        info.USB商品名 = "USB-KEY"
        info.USB製造情報 = "example"
        info.USBドライブ容量 = 8000000000L
        info.USB署名 = "signature"
        info.情報ファイルサイズ = 4096
        info.ボリューム番号 = "1A2B-3C4D"
        info.契約ライセンス数 = 5
        info.使用ライセンス数 = 2
        info.使用期限日 = Date.Today.AddMonths(12)
        info.使用月数 = 12
        info.チャージ本数 = 1
        ' Only slots 0 and 1 of the register are filled and the rest stay Nothing, so the count
        ' printed later reads 2 / 101.
        info(0) = New ライセンス管理簿構造()
        info(1) = New ライセンス管理簿構造()

        Dim formatter As New BinaryFormatter()
        ' FileMode.Create overwrites any existing file. The same formatter is reused to read the
        ' record back.
        Using stream As New FileStream(args(0), FileMode.Create)
            formatter.Serialize(stream, info)
        End Using

        Dim back As USB情報構造
        ' The file is reopened only after the write stream's Using block has closed it, so every
        ' written byte is in the file before reading starts.
        Using stream As New FileStream(args(0), FileMode.Open)
            back = CType(formatter.Deserialize(stream), USB情報構造)
        End Using
        Console.WriteLine("USB商品名: " & back.USB商品名)
        Console.WriteLine("USB製造情報: " & back.USB製造情報)
        Console.WriteLine("USBドライブ容量: " & back.USBドライブ容量)
        Console.WriteLine("USB署名: " & back.USB署名)
        Console.WriteLine("情報ファイルサイズ: " & back.情報ファイルサイズ)
        Console.WriteLine("ボリューム番号: " & back.ボリューム番号)
        Console.WriteLine("使用ライセンス数: " & back.使用ライセンス数 & " / 契約ライセンス数: " & back.契約ライセンス数)
        Console.WriteLine("使用期限日: " & back.使用期限日.ToString("yyyy-MM-dd") & " / 使用月数: " & back.使用月数)
        Console.WriteLine("チャージ本数: " & back.チャージ本数)
        Dim used As Integer = 0
        ' The loop runs 0 To 100 inclusive, covering all 101 slots; index 101 would throw
        ' IndexOutOfRangeException.
        For i As Integer = 0 To 100
            If back(i) IsNot Nothing Then used += 1
        Next
        Console.WriteLine("ライセンス管理簿: " & used & " / 101")

        Dim list As New List(Of 期限日リスト構造)
        For Each arg As String In args.Skip(1)
            ' Each extra argument takes the form "30:2", which gives 期限日数 30 and 出現回数 2.
            Dim parts() As String = arg.Split(":"c)
            list.Add(New 期限日リスト構造 With {.期限日数 = CInt(parts(0)), .出現回数 = CInt(parts(1))})
        Next
        ' Per the tests, the sort puts higher 出現回数 first and breaks ties by lower 期限日数.
        list.Sort(New 期限日リストデータ規則())
        For Each item As 期限日リスト構造 In list
            Console.WriteLine("期限日数 " & item.期限日数 & " 出現回数 " & item.出現回数)
        Next
        Return 0
    End Function

End Module
