' Defines the record layouts for search conditions and search results, and localizes the search
' form's wording. Local_Msg_Set fills the group caption, two legend labels and the LOCAL_MSG table
' by fixed index, so each slot means the same thing in both wording modes: 0 is the result
' sentence suffix, 1 the counter word, 2 to 7 field headings, 8 to 11 bitmap paths, and 12 to 13
' status text.
Option Strict Off
Option Explicit On
Partial Public Class frm_14_Search
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' One search condition: an item name with From and To bounds and a join value, plus separate
	''' strings for individual fields.
	''' </summary>
	Friend Structure Rec_Search
		Public SearchItemName As String
		Public SearchItemFrom As String
		Public SearchItemTo As String
		Public SearchItemJoin As String
		Public Syomei As String
		Public Tyosyamei As String
		Public Sousyomei As String
		Public Bunrui As String
		Public Naiyou As String
		Public Hokan As String
	End Structure
	
	''' <summary>
	''' One result row; TourokuNO is held as a Double, separate from the Integer ID.
	''' </summary>
	Public Structure Rec_SearchData
		Public TourokuNO As Double
		Public ID As Integer
		Public Syomei As String
		Public SyomeiKana As String
		Public Tyosyamei As String
		Public TyosyameiKana As String
		Public Sousyomei As String
		Public SousyomeiKana As String
		Public Syuppan As String
		Public Hokan As String
		Public Naiyou As String
		Public Seikyu As String
		Public Bunrui As String
		Public Bunrui_S As String
		Public Kasidasi_F As String
	End Structure
	
	Private Sub Local_Msg_Set()
		
		' A School_Mode of 0 selects hiragana wording and the plain bitmaps; any other value
		' selects kanji wording and the _H bitmap variants.
		If School_Mode = 0 Then
			
			grp_Search.Text = "じょうけん"
			LOCAL_MSG(0) = "を　ふくむ　本をさがしました。"
			LOCAL_MSG(1) = "さつ"
			LOCAL_MSG(2) = "本のなまえ"
			LOCAL_MSG(3) = "かいたひと"
			LOCAL_MSG(4) = "しゅっぱんしゃ"
			LOCAL_MSG(5) = "よやく"
			LOCAL_MSG(6) = "ないよう"
			LOCAL_MSG(7) = "本のばんごう"
			' Slots 8 to 11 hold relative file paths rather than display text.
			LOCAL_MSG(8) = "BITMAP\YES.BMP"
			LOCAL_MSG(9) = "BITMAP\NO1.BMP"
			LOCAL_MSG(10) = "BITMAP\NO2.BMP"
			LOCAL_MSG(11) = "BITMAP\NO3.BMP"
			LOCAL_MSG(12) = "本をしらべています"
			LOCAL_MSG(13) = "しょりちゅう．．．．しばらくおまちください"
			' Label2 and Label4 form the legend for the available and on-loan states.
			Label2.Text = ":かしだしできます"
			Label4.Text = ":かしだしちゅう"
		Else
			
			grp_Search.Text = "条件を入力してください。"
			LOCAL_MSG(0) = "を 含む 本を探しました。"
			LOCAL_MSG(1) = "冊"
			LOCAL_MSG(2) = "書名"
			LOCAL_MSG(3) = "著者名"
			LOCAL_MSG(4) = "出版社"
			LOCAL_MSG(5) = "予約"
			LOCAL_MSG(6) = "詳細"
			LOCAL_MSG(7) = "登録番号"
			LOCAL_MSG(8) = "BITMAP\YES_H.BMP"
			LOCAL_MSG(9) = "BITMAP\NO1_H.BMP"
			LOCAL_MSG(10) = "BITMAP\NO2_H.BMP"
			LOCAL_MSG(11) = "BITMAP\NO3_H.BMP"
			LOCAL_MSG(12) = "本の検索"
			LOCAL_MSG(13) = "処理中．．．．しばらくお待ちください"
			Label2.Text = ":貸出可能"
			Label4.Text = ":貸出中"
			
		End If
	End Sub
	
	Private Sub Grid_Search_Navigate(ByVal sender As System.Object, ByVal ne As System.Windows.Forms.NavigateEventArgs) Handles Grid_Search.Navigate
		
	End Sub
	
	Private Sub Panel7_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
		
	End Sub
	
	Private Sub Panel6_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
		
	End Sub
	
	Private Sub Panel4_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
		
	End Sub
End Class
