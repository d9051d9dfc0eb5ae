' Routes clicks from a set of on-screen key buttons on Form1. Every button except M_B011 forwards
' to the shared M_Btm_Click with no arguments. M_B011 reads the form-level value forcurs to choose
' one of four text boxes: 1 is txt_Syomei, 2 is txt_Tyosyameir, 3 is txt_Naiyou and 4 is
' txt_KeyWord. If that box ends in an unvoiced hiragana from the か, さ, た or は rows, M_B011
' replaces that character with its voiced form. It then returns focus to the same box and places
' the caret at its end, so forcurs must already name the field the user was editing before the
' click.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "共通フォーム"

    ''' <summary>
    ''' M_B72 is the first of the handlers that forward straight to M_Btm_Click. None of them passes
    ''' sender or e along, so the shared routine cannot learn from its arguments which button was
    ''' pressed. Any per-button behaviour has to come from form state it reads itself.
    ''' </summary>
    Private Sub M_B72_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B72.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B73_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B73.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B74_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B74.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B75_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B75.Click
        M_Btm_Click()
    End Sub

    ''' <summary>
    ''' Only the odd-numbered buttons M_B81, M_B83 and M_B85 are wired in this group. M_B82 and
    ''' M_B84 get no handler in this file, so clicking them runs nothing here.
    ''' </summary>
    Private Sub M_B81_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B81.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B83_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B83.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B85_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B85.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B91_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B91.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B92_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B92.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B93_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B93.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B94_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B94.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B95_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B95.Click
        M_Btm_Click()
    End Sub

    ''' <summary>
    ''' M_B01, M_B03 and M_B05 are separate controls from M_B001, M_B003 and M_B005 below, each with
    ''' its own handler. Both groups end up in the same M_Btm_Click.
    ''' </summary>
    Private Sub M_B01_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B01.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B03_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B03.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B05_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B05.Click
        M_Btm_Click()
    End Sub

    ''' <summary>
    ''' M_B001 through M_B010 form a consecutive run, and each one behaves identically to the
    ''' two-digit buttons above. Renumbering or removing one only needs its Handles clause and the
    ''' control to stay in sync.
    ''' </summary>
    Private Sub M_B001_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B001.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B002_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B002.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B003_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B003.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B004_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B004.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B005_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B005.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B006_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B006.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B007_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B007.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B008_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B008.Click
        M_Btm_Click()
    End Sub

    Private Sub M_B009_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B009.Click
        M_Btm_Click()
    End Sub

    ''' <summary>
    ''' M_B010 is the last button that defers to M_Btm_Click. M_B011 below does its own work and
    ''' never calls the shared routine.
    ''' </summary>
    Private Sub M_B010_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B010.Click
        M_Btm_Click()
    End Sub

    '*****************************************************************************
    '*
    '*区分        :プログラム
    '*機能        :F11 F12キークリックイベント
    '*
    '*****************************************************************************
    Private Sub M_B011_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M_B011.Click
        ' sMozi holds the last character of txt_Syomei and is used only in Case 1. Cases 2 to 4
        ' reuse sMozi2 instead. Each case assigns its variable before reading it, so no value
        ' carries over between branches.
        Dim sMozi As String     '変換文字
        Dim sMozi2 As String

        ' forcurs selects the target field. Any value other than 1, 2, 3 or 4 matches no Case, so
        ' the click changes no text and moves neither focus nor caret.
        Select Case forcurs
            Case 1
                ' The length check guards the Substring call below. On an empty box, Length - 1
                ' would be -1 and Substring would throw. With the check, an empty field is left as
                ' it is, but it still gets focus afterwards.
                If (txt_Syomei.Text.Length > 0) Then
                    ' Substring is zero-based, so start Length - 1 with length 1 takes exactly the
                    ' final character. For "やまか" (length 3), index 2 yields "か".
                    sMozi = txt_Syomei.Text.Substring(txt_Syomei.Text.Length() - 1, 1)
                    ' Mid is one-based and keeps the first Length - 1 characters, dropping the
                    ' last one before the voiced form is appended. Tracing "やまか": Mid("やまか", 1, 2)
                    ' gives "やま", and appending "が" gives "やまが". For a one-character box "か",
                    ' Mid(s, 1, 0) gives "" and the result is "が".
                    If (sMozi = "か") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "が"
                    ElseIf (sMozi = "き") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぎ"
                    ElseIf (sMozi = "く") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぐ"
                    ElseIf (sMozi = "け") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "げ"
                    ElseIf (sMozi = "こ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ご"
                    ElseIf (sMozi = "さ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ざ"
                    ElseIf (sMozi = "し") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "じ"
                    ElseIf (sMozi = "す") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ず"
                    ElseIf (sMozi = "せ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぜ"
                    ElseIf (sMozi = "そ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぞ"
                    ElseIf (sMozi = "た") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "だ"
                    ElseIf (sMozi = "ち") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぢ"
                    ElseIf (sMozi = "つ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "づ"
                    ElseIf (sMozi = "て") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "で"
                    ElseIf (sMozi = "と") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ど"
                    ElseIf (sMozi = "は") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ば"
                    ElseIf (sMozi = "ひ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "び"
                    ElseIf (sMozi = "ふ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぶ"
                    ElseIf (sMozi = "へ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "べ"
                    ElseIf (sMozi = "ほ") Then
                        txt_Syomei.Text = Mid(txt_Syomei.Text, 1, txt_Syomei.Text.Length() - 1) & "ぼ"
                    End If
                End If
                ' Assigning ActiveControl hands input focus back to the field being edited, away
                ' from the button that received the click.
                Me.ActiveControl = txt_Syomei

                ' Assigning Text on a TextBox resets the caret to the start. Setting
                ' SelectionStart to TextLength puts the caret back after the last character, which
                ' is where this routine looks on its next click.
                txt_Syomei.SelectionStart = txt_Syomei.TextLength

            ' Case 2 applies the same twenty-entry mapping to txt_Tyosyameir. Any change to the
            ' mapping must be copied into all four cases to keep the fields consistent.
            Case 2
                ' The empty-text guard is repeated for each field. Without it, Substring(-1, 1)
                ' would throw an exception.
                If (txt_Tyosyameir.Text.Length > 0) Then
                    sMozi2 = txt_Tyosyameir.Text.Substring(txt_Tyosyameir.Text.Length() - 1, 1)
                    ' The branches are checked in order and only the first match fires. Because
                    ' the replacement character is never itself a key in the list, one click
                    ' voices the character at most once.
                    If (sMozi2 = "か") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "が"
                    ElseIf (sMozi2 = "き") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぎ"
                    ElseIf (sMozi2 = "く") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぐ"
                    ElseIf (sMozi2 = "け") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "げ"
                    ElseIf (sMozi2 = "こ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ご"
                    ElseIf (sMozi2 = "さ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ざ"
                    ElseIf (sMozi2 = "し") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "じ"
                    ElseIf (sMozi2 = "す") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ず"
                    ElseIf (sMozi2 = "せ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぜ"
                    ElseIf (sMozi2 = "そ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぞ"
                    ElseIf (sMozi2 = "た") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "だ"
                    ElseIf (sMozi2 = "ち") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぢ"
                    ElseIf (sMozi2 = "つ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "づ"
                    ElseIf (sMozi2 = "て") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "で"
                    ElseIf (sMozi2 = "と") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ど"
                    ElseIf (sMozi2 = "は") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ば"
                    ElseIf (sMozi2 = "ひ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "び"
                    ElseIf (sMozi2 = "ふ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぶ"
                    ElseIf (sMozi2 = "へ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "べ"
                    ElseIf (sMozi2 = "ほ") Then
                        txt_Tyosyameir.Text = Mid(txt_Tyosyameir.Text, 1, txt_Tyosyameir.Text.Length() - 1) & "ぼ"
                    End If
                End If

                ' Focus returns to txt_Tyosyameir whether or not a replacement happened. A click
                ' on a non-matching character still moves focus into this field.
                Me.ActiveControl = txt_Tyosyameir

                ' The caret goes back to the end, because the Text assignment above moved it to
                ' position 0.
                txt_Tyosyameir.SelectionStart = txt_Tyosyameir.TextLength

            ' Case 3 targets txt_Naiyou, using the same rules as the other cases.
            Case 3
                ' Only the final character is examined, even if the caret or selection sat
                ' elsewhere before the click. Text before the last position is never changed.
                If (txt_Naiyou.Text.Length > 0) Then
                    sMozi2 = txt_Naiyou.Text.Substring(txt_Naiyou.Text.Length() - 1, 1)
                    If (sMozi2 = "か") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "が"
                    ElseIf (sMozi2 = "き") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぎ"
                    ElseIf (sMozi2 = "く") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぐ"
                    ElseIf (sMozi2 = "け") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "げ"
                    ElseIf (sMozi2 = "こ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ご"
                    ElseIf (sMozi2 = "さ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ざ"
                    ElseIf (sMozi2 = "し") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "じ"
                    ElseIf (sMozi2 = "す") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ず"
                    ElseIf (sMozi2 = "せ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぜ"
                    ElseIf (sMozi2 = "そ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぞ"
                    ElseIf (sMozi2 = "た") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "だ"
                    ElseIf (sMozi2 = "ち") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぢ"
                    ElseIf (sMozi2 = "つ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "づ"
                    ElseIf (sMozi2 = "て") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "で"
                    ElseIf (sMozi2 = "と") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ど"
                    ElseIf (sMozi2 = "は") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ば"
                    ElseIf (sMozi2 = "ひ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "び"
                    ElseIf (sMozi2 = "ふ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぶ"
                    ElseIf (sMozi2 = "へ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "べ"
                    ElseIf (sMozi2 = "ほ") Then
                        txt_Naiyou.Text = Mid(txt_Naiyou.Text, 1, txt_Naiyou.Text.Length() - 1) & "ぼ"
                    End If
                End If

                ' Focus returns to txt_Naiyou after any edit, and also when the box was empty or
                ' ended in a character outside the map.
                Me.ActiveControl = txt_Naiyou

                ' This keeps the caret at the end, so the last character stays the one at the
                ' insertion point.
                txt_Naiyou.SelectionStart = txt_Naiyou.TextLength

            ' Case 4 targets txt_KeyWord. It is the last value of forcurs that this handler
            ' responds to.
            Case 4
                ' If txt_KeyWord is empty, the substitution is skipped and the code goes straight
                ' to focusing the box.
                If (txt_KeyWord.Text.Length > 0) Then
                    sMozi2 = txt_KeyWord.Text.Substring(txt_KeyWord.Text.Length() - 1, 1)
                    If (sMozi2 = "か") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "が"
                    ElseIf (sMozi2 = "き") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぎ"
                    ElseIf (sMozi2 = "く") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぐ"
                    ElseIf (sMozi2 = "け") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "げ"
                    ElseIf (sMozi2 = "こ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ご"
                    ElseIf (sMozi2 = "さ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ざ"
                    ElseIf (sMozi2 = "し") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "じ"
                    ElseIf (sMozi2 = "す") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ず"
                    ElseIf (sMozi2 = "せ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぜ"
                    ElseIf (sMozi2 = "そ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぞ"
                    ElseIf (sMozi2 = "た") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "だ"
                    ElseIf (sMozi2 = "ち") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぢ"
                    ElseIf (sMozi2 = "つ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "づ"
                    ElseIf (sMozi2 = "て") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "で"
                    ElseIf (sMozi2 = "と") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ど"
                    ElseIf (sMozi2 = "は") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ば"
                    ElseIf (sMozi2 = "ひ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "び"
                    ElseIf (sMozi2 = "ふ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぶ"
                    ElseIf (sMozi2 = "へ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "べ"
                    ElseIf (sMozi2 = "ほ") Then
                        txt_KeyWord.Text = Mid(txt_KeyWord.Text, 1, txt_KeyWord.Text.Length() - 1) & "ぼ"
                    End If
                End If

                ' Focus returns to txt_KeyWord, which completes the same edit-then-focus sequence
                ' used in the other three cases.
                Me.ActiveControl = txt_KeyWord

                ' With the caret at TextLength, a following press of this key acts on the
                ' character just converted or just typed.
                txt_KeyWord.SelectionStart = txt_KeyWord.TextLength

        End Select

    End Sub

#End Region

End Class
