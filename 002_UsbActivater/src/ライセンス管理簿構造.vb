''' <summary>
''' One record of the licence register that USB情報構造 holds in its 101 slots.
''' </summary>
<System.Serializable()> _
Public Class ライセンス管理簿構造
End Class
