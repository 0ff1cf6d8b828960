' Searches the text records of a line-based data file, jwc_temp.txt, and writes the positions of
' matches to temp.txt, one line each of origin X, origin Y, X and Y. SearchForm_Load first
' restores the search history and options from jms.dat and jms_2.dat. Command1_Click then does the
' whole job: it checks the input, scans the file in two phases split by the first line starting
' with "#", and either appends matches straight to wbuff through out_data or collects them with
' Data_get and Data_get_2 for a later distance or numeric pass. The header phase fills the shared
' fields that the body phase and those helpers read, so the helpers only give sensible results
' during or after a scan. The CheckedChanged handlers keep the paired option boxes exclusive, and
' Save_data writes the history back only when something was output.
Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Text
Namespace Project1
Friend Class SearchForm
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Filled by SearchForm_Load; the ComboBox2 loop writes the same slots 0 to 9 after the
	''' ComboBox1 loop has written them.
	''' </summary>
	Dim strCom_count(10) As String
	Dim intI As Integer ' コンボボックスに使う
	Dim strFileName As String
	''' <summary>
	''' Both factors come from strHs, picked by a hex group digit: the first by the header's strLg,
	''' the second by the current strLg1. A coordinate is converted by multiplying by the first and
	''' dividing by the second.
	''' </summary>
	Dim dblMotobairitu As Double
	Dim dblImabairitu As Double
	Dim dblPai As Double
	Dim strSerch As String
    Dim strSerch_2 As String
	Dim strMessage As String
    Dim intCount_1 As Integer
    Dim intCount_2 As Integer
	Dim strHcw() As String
	Dim strBuff As String
	Dim intFl As Integer
	Dim strHch() As String
	Dim strHcd() As String
	Dim strHp1() As String
	Dim strHs() As String
	Dim strLg As String
	Dim strLg1 As String
	Dim strLy() As String
	Dim strCn As String
	Dim strLt As String
	Dim strLc As String
	Dim strMoji() As String
	Dim intCount2 As Integer
	Dim intCount2_2 As Integer
	Dim strCount1 As String
	Dim strCount1_2 As String
	Dim dblX As Double
	Dim dblY As Double
	''' <summary>
	''' Collects every output line, each ending in vbCrLf. temp.txt is written only when this buffer
	''' is non-empty at the end of Command1_Click.
	''' </summary>
	Dim wbuff As New StringBuilder
	Dim dblCut As Double
	Dim intMoji_count As Integer
	''' <summary>
	''' Set from fields 3 and 4 of the hp1 header record, and written at the start of every output
	''' line.
	''' </summary>
	Dim dblKiten_X As Double
	Dim dblKiten_Y As Double
	''' <summary>
	''' The record split on double quotes, so element 1 starts with the label text.
	''' </summary>
	Dim strMoji_Moto(), strMoji_Moto_2() As String
	Dim strSerach_1 As String
    ''' <summary>
    ''' Each column holds one collected record: rows 0 to 5 are its first six space-separated
    ''' fields, and row 6 is the group digit current when it was read. Column 0 is never filled, so
    ''' every loop over these arrays starts at 1.
    ''' </summary>
    Dim str_Works(6, 0), str_Works_2(6, 0) As String
    Dim intStr_count As Integer
    ''' <summary>
    ''' When True, fixed folders are used and every Catch breaks into the debugger. SearchForm_Load
    ''' leaves it False.
    ''' </summary>
    Dim blnCheckState As Boolean = False
    ''' <summary>
    ''' Prefix for temp.txt only. strFileName is the prefix for the input file and both settings
    ''' files.
    ''' </summary>
    Dim strOutputFileName As String
	
	''' <summary>
	''' Runs one full search: validate, update history, scan the file, run the optional
	''' pair-distance or numeric pass, report, then write and exit. Only a "Yes" to the not-found
	''' prompt returns with the form still open.
	''' </summary>
	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        dblPai = Math.PI
        intMoji_count = 0
        ' Resets the collections to the single empty column 0. A repeated click after a "Yes"
        ' reply then starts from nothing instead of keeping the last run's records.
        ReDim str_Works(6, 0), str_Works_2(6, 0)
        intFl = 0
        dblCut = 0
        ' Clears the buffer for the same reason: a second search in the same session must not
        ' write the first one's lines.
        wbuff.Length = 0
		strSerch = ComboBox1.Text
		strSerach_1 = strSerch
		' The search text is required only in text mode (CheckBox4). The second text is required
		' only when the pair option CheckBox3 is also on.
		If CheckBox4.CheckState = System.Windows.Forms.CheckState.Checked Then
			If strSerch = "" Then
				strMessage = "空白です。"
                MsgBox(strMessage, MsgBoxStyle.Exclamation, Me.Text)
                ComboBox1.Focus()
                Exit Sub
			End If
			If CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked Then
                strSerch_2 = ComboBox2.Text
                If strSerch_2 = "" Then
                    strMessage = "空白です。"
                    MsgBox(strMessage, MsgBoxStyle.Exclamation, Me.Text)
                    ComboBox2.Focus()
                    Exit Sub
                End If

            End If
        End If
        ' Range bounds are checked only for numeric mode with the range option. The numeric pass
        ' later compares with Val against these same boxes.
        If CheckBox5.CheckState = System.Windows.Forms.CheckState.Checked And CheckBox7.CheckState = System.Windows.Forms.CheckState.Checked Then
            If TextBox2.Text = "" Then
                strMessage = "空白です。"
                MsgBox(strMessage, MsgBoxStyle.Exclamation, Me.Text)
                TextBox2.Focus()
                Exit Sub
            End If
            If TextBox3.Text = "" Then
                strMessage = "空白です。"
                MsgBox(strMessage, MsgBoxStyle.Exclamation, Me.Text)
                TextBox3.Focus()
                Exit Sub
            End If
            ' Val turns non-numeric text into 0. Lower "10" and upper "5" give -5 and are
            ' rejected, and equal bounds give 0 and are rejected too, so the upper bound must be
            ' strictly larger.
            If Val(TextBox3.Text) - Val(TextBox2.Text) <= 0 Then
                strMessage = "範囲値の指定が不正です。"
                MsgBox(strMessage, MsgBoxStyle.Exclamation, Me.Text)
                TextBox3.Focus()
                Exit Sub
            End If
        End If

        ' A text not yet in the history goes to the top. With 11 items the last is dropped first,
        ' so the list never grows past 11. Example: 11 items, remove one to get 10, insert to get
        ' 11.
        If ComboBox1.FindStringExact(ComboBox1.Text) = -1 Then
            If ComboBox1.Items.Count > 10 Then
                ComboBox1.Items.RemoveAt(ComboBox1.Items.Count - 1)
            End If
            ComboBox1.Items.Insert(0, ComboBox1.Text)
        End If
        If CheckBox3.CheckState = CheckState.Checked Then
            If ComboBox2.FindStringExact(ComboBox2.Text) = -1 Then
                If ComboBox2.Items.Count > 10 Then
                    ComboBox2.Items.RemoveAt(ComboBox2.Items.Count - 1)
                End If
                ComboBox2.Items.Insert(0, ComboBox2.Text)
            End If
        End If
        Dim intFile As Short

        ' Any exception during the scan ends it, shows the message, and closes the file in
        ' Finally. Execution then continues below with whatever was collected before the failure.
        Try
            intFile = FreeFile()
            FileOpen(intFile, strFileName & "jwc_temp.txt", OpenMode.Input)
            '  CAD temp データから読み込みデータ作り
            intCount_1 = 1
            Do While Not EOF(intFile)

                strBuff = LineInput(intFile)

                ' intFl is 0 while reading header records and becomes 1 after the first line
                ' starting with "#". That line itself is still run through the header tests below.
                If intFl <> 1 Then

                    ' Three-letter keys are tested before two-letter ones. An "hcw" line also
                    ' matches none of the two-letter cases, since they compare only "hc".
                    Select Case Mid(strBuff, 1, 3)
                        Case "hcw"
                            strHcw = Split(strBuff, " ")
                        Case "hch"
                            strHch = Split(strBuff, " ")
                        Case "hcd"
                            strHcd = Split(strBuff, " ")
                        Case "hp1"
                            strHp1 = Split(strBuff, " ")
                            ' Val returns 0 for a missing or non-numeric field, so the origin
                            ' defaults to 0 rather than failing.
                            dblKiten_X = Val(strHp1(3))
                            dblKiten_Y = Val(strHp1(4))
                    End Select

                    Select Case Mid(strBuff, 1, 2)
                        Case "hs"
                            strHs = Split(strBuff, " ")
                        Case "lg"
                            ' Only the single character after "lg" is kept, used as a hex digit.
                            ' In the header both strLg and strLg1 take it, while body "lg" lines
                            ' change only strLg1, so strLg keeps the header's group for the whole
                            ' run.
                            strLg = Mid(strBuff, 3, 1)
                            strLg1 = strLg
                        Case "ly"
                            strLy = Split(strBuff, " ")
                        Case "cn"
                            strCn = Val(Mid(strBuff, 3))
                        Case "lt"
                            strLt = Val(Mid(strBuff, 3))
                        Case "lc"
                            strLc = Val(Mid(strBuff, 3))
                    End Select

                    '  マイナスデータの場合はこのルーチンを抜ける
                    Select Case Strings.Left(strBuff, 1)
                        Case "#"
                            intFl = 1
                    End Select
                Else
                    Select Case Mid(strBuff, 1, 2)
                        Case "lg"
                            strLg1 = Mid(strBuff, 3, 1)
                    End Select

                    Select Case Mid(strBuff, 1, 2)
                        ' Only records with these two-letter prefixes reach the text handling;
                        ' every other body line jumps straight to Skip_loop.
                        Case "ch", "cv", "cs", "cr", "co", "cp", "ct", "cz", "c2"
                            ' 文字

                        Case Else
                            GoTo Skip_loop
                    End Select

                    strMoji = Split(strBuff, " ")
                    ' The group digit is read as hex and shifted by one, because element 0 of
                    ' strHs is the record's own key. Example: strLg "0" picks strHs(1), and "A"
                    ' picks strHs(11).
                    dblMotobairitu = Val(strHs(Val("&h" & strLg) + 1))
                    dblImabairitu = Val(strHs(Val("&h" & strLg1) + 1))
                    ' 文字を拾う処理
                    If CheckBox4.CheckState = CheckState.Checked Then
                        If CheckBox3.CheckState = CheckState.Checked AndAlso CheckBox8.CheckState = CheckState.Unchecked Then
                            ' When the label itself contains quotes, the split yields more than
                            ' two parts. Element 1 is then rebuilt as everything after the first
                            ' quote. Example: the text after the fields being a"b gives parts a
                            ' and b, and Mid from Len(part 0) + 2 restores a"b.
                            strMoji_Moto_2 = Split(strBuff, """")
                            If UBound(strMoji_Moto_2) > 1 Then
                                strMoji_Moto_2(1) = Mid(strBuff, Len(strMoji_Moto_2(0)) + 2)
                            End If
                            ' 半角、全角を区別
                            ' 0チェック
                            ' 文字カウントを取る
                            If CheckBox2.CheckState = System.Windows.Forms.CheckState.Unchecked Then
                                ' With CheckBox2 off, backslashes become the full-width yen sign
                                ' and both sides are widened with StrConv. Half-width and
                                ' full-width forms of the same text then match each other.
                                strMoji_Moto_2(1) = Replace(strMoji_Moto_2(1), "\", "￥")
                                strMoji_Moto_2(1) = StrConv(strMoji_Moto_2(1), vbWide)
                                strSerch_2 = Replace(strSerch_2, "\", "￥")
                                strSerch_2 = StrConv(strSerch_2, vbWide)
                            End If
                            intCount2_2 = Len(strMoji_Moto_2(1))
                            ' InStr gives the 1-based position or 0, stored as a string. For
                            ' example, "B" in "ABC" gives "2", while 0 means no match.
                            strCount1_2 = InStr(strMoji_Moto_2(1), strSerch_2)
                            ' CheckBox1 demands the whole label equal the search text; otherwise
                            ' any substring hit counts. Second-text hits are only collected, for
                            ' the distance pass.
                            If CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked Then
                                If strSerch_2 = strMoji_Moto_2(1) Then
                                    Data_get_2()
                                End If
                            Else
                                If strCount1_2 <> "" And strCount1_2 <> 0 Then
                                    Data_get_2()
                                End If
                            End If
                        End If
                        If CheckBox8.CheckState = System.Windows.Forms.CheckState.Unchecked Then
                            strMoji_Moto = Split(strBuff, """")
                            If UBound(strMoji_Moto) > 1 Then
                                strMoji_Moto(1) = Mid(strBuff, Len(strMoji_Moto(0)) + 2)
                            End If
                            ' 半角、全角を区別
                            ' 0チェック
                            ' 文字カウントを取る
                            If CheckBox2.CheckState = System.Windows.Forms.CheckState.Unchecked Then
                                strMoji_Moto(1) = Replace(strMoji_Moto(1), "\", "￥")
                                strMoji_Moto(1) = StrConv(strMoji_Moto(1), vbWide)
                                strSerch = Replace(strSerch, "\", "￥")
                                strSerch = StrConv(strSerch, vbWide)
                            End If
                            intCount2 = Len(strMoji_Moto(1))
                            strCount1 = InStr(strMoji_Moto(1), strSerch)
                            If CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked Then
                                If strSerch = strMoji_Moto(1) Then
                                    ' With the pair option, first-text hits are collected for the
                                    ' distance pass. Without it, each hit is converted and written
                                    ' at once by out_data.
                                    If CheckBox3.CheckState = CheckState.Checked Then
                                        Data_get()
                                    Else
                                        out_data()
                                    End If
                                End If
                            Else
                                If strCount1 <> "" And strCount1 <> 0 Then
                                    If CheckBox3.CheckState = CheckState.Checked Then
                                        Data_get()
                                    Else
                                        out_data()
                                    End If

                                End If
                            End If
                        End If
                        ' In regex mode the combo texts are used directly as patterns, with no
                        ' widening and no rebuilding of quoted text. An invalid pattern throws and
                        ' ends the scan through the Catch below.
                        If CheckBox8.CheckState = System.Windows.Forms.CheckState.Checked Then
                            strMoji_Moto = Split(strBuff, """")
                            If CheckBox3.CheckState = CheckState.Checked Then
                                If Regex.IsMatch(strMoji_Moto(1), ComboBox1.Text) Then
                                    Data_get()
                                End If
                                If Regex.IsMatch(strMoji_Moto(1), ComboBox2.Text) Then
                                    Data_get_2()
                                End If
                            Else
                                If Regex.IsMatch(strMoji_Moto(1), ComboBox1.Text) Then
                                    out_data()
                                End If
                            End If
                        End If
                    Else
                        ' In numeric mode every text record is collected, and the numeric test
                        ' happens after the scan.
                        If CheckBox5.CheckState = System.Windows.Forms.CheckState.Checked Then
                            Data_get()
                        End If
                    End If


                End If
' Every line, including header lines and skipped records, passes here and adds to dblCut.
Skip_loop:
                intCount_1 = intCount_1 + 1
                dblCut = dblCut + 1

            Loop
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK)
            If blnCheckState = True Then
                System.Diagnostics.Debugger.Break()
            End If
        Finally
            FileClose(intFile)
        End Try

        ' Because dblCut counts every line read, it is 0 only when the file had no lines or the
        ' first read failed.
        If dblCut = 0 Then
            strMessage = "【 検索対象のデータがありません 】"
            System.Windows.Forms.MessageBox.Show(strMessage, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        '  座標よりの計算
        Dim dblDistance As Double '2点の距離
        Dim dblx1 As Double '検索点1
        Dim dblY1 As Double '検索点1
        Dim dblX2 As Double '一覧点2
        Dim dblY2 As Double '一覧点2
        ' Pairs every second-text record with every first-text record. Each coordinate is divided
        ' by the factor of the group stored in its row 6, so records from different groups are
        ' compared on one basis.
        If CheckBox4.CheckState = CheckState.Checked Then
            If CheckBox3.CheckState = CheckState.Checked Then
                Dim intCount, intCount_2 As Integer
                For intCount_2 = 1 To UBound(str_Works_2, 2)
                    For intCount = 1 To UBound(str_Works, 2)
                        dblx1 = CDbl(str_Works(1, intCount)) / CDbl(strHs(CDbl("&h" & str_Works(6, intCount)) + 1))
                        dblY1 = CDbl(str_Works(2, intCount)) / CDbl(strHs(CDbl("&h" & str_Works(6, intCount)) + 1))
                        dblX2 = CDbl(str_Works_2(1, intCount_2)) / CDbl(strHs(CDbl("&h" & str_Works_2(6, intCount_2)) + 1))
                        dblY2 = CDbl(str_Works_2(2, intCount_2)) / CDbl(strHs(CDbl("&h" & str_Works_2(6, intCount_2)) + 1))
                        dblDistance = Math.Sqrt((dblx1 - dblX2) ^ 2 + (dblY1 - dblY2) ^ 2)
                        ' The lower limit skips a record paired with itself, which happens when
                        ' one label matched both texts. A second-text record near several
                        ' first-text records is output once per neighbour.
                        If dblDistance < Val(TextBox1.Text) And dblDistance > 0.00001 Then
                            dblMotobairitu = Val(strHs(Val("&h" & strLg) + 1))
                            dblImabairitu = Val(strHs(Val("&h" & str_Works_2(6, intCount_2)) + 1))
                            ' Worked example: with factors 1 for group 0 and 2 for group 1, a
                            ' group-1 record at (20, 4) compares as (10, 2). If the header group
                            ' is 0, it is written as 20 × 1 / 2 = 10 and 4 × 1 / 2 = 2.
                            dblX = (Val(str_Works_2(1, intCount_2)) * dblMotobairitu) / dblImabairitu
                            dblY = (Val(str_Works_2(2, intCount_2)) * dblMotobairitu) / dblImabairitu
                            intMoji_count = intMoji_count + 1
                            With wbuff
                                .Append(CStr(dblKiten_X))
                                .Append(" ")
                                .Append(CStr(dblKiten_Y))
                                .Append(" ")
                                .Append(CStr(dblX))
                                .Append(" ")
                                .Append(CStr(dblY))
                                .Append(" ")
                                .Append(vbCrLf)
                            End With
                        End If
                    Next intCount
                Next intCount_2
            End If
        End If

        Dim intMax As Integer
        Dim intMin As Integer
        ' Row 5 is the label as cleaned by Data_get. The pattern accepts forms such as "12.5",
        ' "-3" or "1.2.3", and Val reads the last as 1.2.
        If CheckBox5.CheckState = CheckState.Checked Then
            Dim intCount As Integer
            intMax = 0
            intMin = 0
            For intCount = 1 To UBound(str_Works, 2)
                If System.Text.RegularExpressions.Regex.IsMatch(str_Works(5, intCount), "^[+-]?[0-9,.]+$") Then
                    ' With the range option, each label inside the inclusive TextBox2 to TextBox3
                    ' range is output and counted.
                    If CheckBox7.CheckState = System.Windows.Forms.CheckState.Checked Then
                        If Val(str_Works(5, intCount)) >= Val(TextBox2.Text) And Val(str_Works(5, intCount)) <= Val(TextBox3.Text) Then
                            With wbuff
                                .Append(CStr(dblKiten_X))
                                .Append(" ")
                                .Append(CStr(dblKiten_Y))
                                .Append(" ")
                                .Append(str_Works(1, intCount))
                                .Append(" ")
                                .Append(str_Works(2, intCount))
                                .Append(vbCrLf)
                            End With
                            intMoji_count = intMoji_count + 1
                        End If
                    Else
                        ' Index 0 never holds data, so 0 means "none yet". The strict comparisons
                        ' keep the earliest of equal values. Example: values 3, 7, 7 leave intMax
                        ' at 2.
                        If intMax = 0 Then
                            intMax = intCount
                        End If
                        If intMin = 0 Then
                            intMin = intCount
                        End If
                        If Val(str_Works(5, intMax)) < Val(str_Works(5, intCount)) Then
                            intMax = intCount
                        End If
                        If Val(str_Works(5, intMin)) > Val(str_Works(5, intCount)) Then
                            intMin = intCount
                        End If
                    End If
                End If
            Next intCount
            ' Only one line is written, for the maximum when RadioButton1 is checked and the
            ' minimum otherwise. Nothing is written when no label was numeric. This path does not
            ' add to intMoji_count.
            If CheckBox6.CheckState = CheckState.Checked And intMax <> 0 Then
                If RadioButton1.Checked = True Then
                    With wbuff
                        .Append(CStr(dblKiten_X))
                        .Append(" ")
                        .Append(CStr(dblKiten_Y))
                        .Append(" ")
                        .Append(str_Works(1, intMax))
                        .Append(" ")
                        .Append(str_Works(2, intMax))
                        .Append(vbCrLf)
                    End With
                Else
                    With wbuff
                        .Append(CStr(dblKiten_X))
                        .Append(" ")
                        .Append(CStr(dblKiten_Y))
                        .Append(" ")
                        .Append(str_Works(1, intMin))
                        .Append(" ")
                        .Append(str_Works(2, intMin))
                        .Append(vbCrLf)
                    End With
                End If
            End If
        End If

        Dim intA As Short
        ' Text mode reports the count found. On "Yes" to the not-found prompt the method returns
        ' and the form stays open. On "No" the buffer is empty, so nothing is written and the
        ' application exits.
        If CheckBox4.CheckState = System.Windows.Forms.CheckState.Checked Then
            If intMoji_count = 0 Then
                If CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked Then
                    strMessage = "【 " & ComboBox1.Text & " + " & ComboBox2.Text & " 】  は見つかりませんでした。"
                Else
                    strMessage = "【 " & ComboBox1.Text & " 】  は見つかりませんでした。"
                End If
                strMessage = strMessage & vbCrLf & vbCrLf & "他の文字を検索しますか？。"
                intA = MsgBox(strMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Information, Me.Text)
                If intA = MsgBoxResult.Yes Then
                    Exit Sub
                End If
            Else
                If CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked Then
                    strMessage = "【 " & ComboBox1.Text & " + " & ComboBox2.Text & " 】" & vbCr & vbCr & intMoji_count & "  個見つかりました。"
                Else
                    strMessage = "【 " & ComboBox1.Text & " 】  " & intMoji_count & "  個見つかりました。"
                End If
                intA = MsgBox(strMessage, MsgBoxStyle.Information, Me.Text)
            End If
        Else
            ' Without the range option, numeric mode reports the maximum or minimum that the loop
            ' above found, or that no label was numeric.
            If CheckBox7.CheckState = System.Windows.Forms.CheckState.Checked Or intMax = 0 Then
                If intMoji_count = 0 Then
                    strMessage = "【 数値と判断できるものがありませんでした。 】  "
                Else
                    strMessage = "【 " & ComboBox1.Text & " 】  " & intMoji_count & "  個見つかりました。"
                End If
            Else
                If RadioButton1.Checked = True Then
                    strMessage = "最大値は、【 " & str_Works(5, intMax) & " 】  です。"
                Else
                    strMessage = "最小値は、【 " & str_Works(5, intMin) & " 】  です。"
                End If
            End If
            intA = MsgBox(strMessage, MsgBoxStyle.Information, Me.Text)
        End If
        ' The history is saved only together with an output file. The Cancel button closes without
        ' saving either.
        If wbuff.ToString <> "" Then
            Write_Data()
            Save_data()
        End If
        Me.Close()
        Application.Exit()
	End Sub
	
    ''' <summary>
    ''' Overwrites temp.txt with the buffer. Print adds no line ending of its own, because each
    ''' buffered line already ends in vbCrLf.
    ''' </summary>
    Public Sub Write_Data()
        '  ファイル書き込み
        Dim intFile As Short
        Try
            intFile = FreeFile()

            FileOpen(intFile, strOutputFileName & "temp.txt", OpenMode.Output)
            Print(intFile, wbuff.ToString)

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.Text)
            If blnCheckState = True Then
                System.Diagnostics.Debugger.Break()
            End If
        Finally
            FileClose(intFile)
        End Try
    End Sub

	''' <summary>
	''' Writes the history lists and options to the two settings files. The highest index is capped
	''' at 10, so up to 11 entries are written, while SearchForm_Load reads back only 10. An empty
	''' list writes no entries.
	''' </summary>
	Public Sub Save_data()
		Dim intFile, i As Integer
        Dim intMax As Integer
        ' 検索文字列の書き込み
        If ComboBox1.Items.Count - 1 >= 10 Then
            intMax = 10
        Else
            intMax = ComboBox1.Items.Count - 1
        End If
        Try
            intFile = FreeFile()
            FileOpen(intFile, strFileName & "jms.dat", OpenMode.Output)
            For i = 0 To intMax
                PrintLine(intFile, ComboBox1.Items.Item(i))
            Next i
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.Text)
            If blnCheckState = True Then
                System.Diagnostics.Debugger.Break()
            End If
        Finally
            FileClose(intFile)
        End Try
        ' オプションの書き込み
        If ComboBox2.Items.Count - 1 >= 10 Then
            intMax = 10
        Else
            intMax = ComboBox2.Items.Count - 1
        End If
        Try
            intFile = FreeFile()
            ' The line order here must match the reading order in SearchForm_Load: distance, then
            ' CheckBox1 to CheckBox3 states as numbers, then the ComboBox2 history.
            FileOpen(intFile, strFileName & "jms_2.dat", OpenMode.Output)
            PrintLine(intFile, TextBox1.Text)
            PrintLine(intFile, CheckBox1.CheckState)
            PrintLine(intFile, CheckBox2.CheckState)
            PrintLine(intFile, CheckBox3.CheckState)
            For i = 0 To intMax
                PrintLine(intFile, ComboBox2.Items.Item(i))
            Next i
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.Text)
            If blnCheckState = True Then
                System.Diagnostics.Debugger.Break()
            End If
        Finally
            FileClose(intFile)
        End Try

    End Sub
	
	''' <summary>
	''' Closes and exits without writing output or history.
	''' </summary>
	Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
        Me.Close()
        Application.Exit()
	End Sub
	
	Private Sub SearchForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim intIfile As Integer
        Dim strStr As String
        ' The flag ends up False, so both prefixes are empty and every file is opened relative to
        ' the current directory.
        blnCheckState = True
        blnCheckState = False

        If blnCheckState = True Then
            strFileName = "d:\jww\test\jms\"
            strOutputFileName = "D:\TestUser\Desktop\"
        Else
            strFileName = ""
            strOutputFileName = ""
        End If

        ' コンボボックスに登録の文字列を書き込み
        intIfile = FreeFile()
        Try
            ' A failure anywhere here, such as a missing file, an empty jms.dat (SelectedIndex 0
            ' then has no item), or fewer than four lines in jms_2.dat, shows the message. All
            ' settings not yet read keep their designer values.
            FileOpen(intIfile, strFileName & "jms.dat", OpenMode.Input)
            For intI = 0 To 9
                If EOF(intIfile) = True Then
                    Exit For
                End If
                strStr = LineInput(intIfile)
                Call ComboBox1.Items.Add(strStr)
                strCom_count(intI) = strStr
            Next intI
            ComboBox1.SelectedIndex = 0
            FileClose(intIfile)
            ' オプションの読み込み
            intIfile = FreeFile()
            FileOpen(intIfile, strFileName & "jms_2.dat", OpenMode.Input)
            strStr = LineInput(intIfile)
            TextBox1.Text = strStr
            strStr = LineInput(intIfile)
            ' The stored number is converted back to a CheckState. Setting CheckBox3 also fires
            ' its handler, which enables or disables the distance box and the second combo.
            CheckBox1.CheckState = Val(strStr)
            strStr = LineInput(intIfile)
            CheckBox2.CheckState = Val(strStr)
            strStr = LineInput(intIfile)
            CheckBox3.CheckState = Val(strStr)
            For intI = 0 To 9
                If EOF(intIfile) = True Then
                    Exit For
                End If
                strStr = LineInput(intIfile)
                Call ComboBox2.Items.Add(strStr)
                strCom_count(intI) = strStr
            Next intI

            ' The second history entry is preselected only when the pair option was saved as on.
            If CheckBox3.CheckState = System.Windows.Forms.CheckState.Checked Then
                ComboBox2.SelectedIndex = 0
            End If
            Me.Show()
            ComboBox1.Focus()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, Me.Text)
            If blnCheckState = True Then
                System.Diagnostics.Debugger.Break()
            End If
        Finally
            FileClose(intIfile)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the current record's position from its group to the header group and appends one
    ''' output line. Example: x = 30 with header factor 1 and current factor 3 gives 30 × 1 / 3 =
    ''' 10.
    ''' </summary>
    Public Sub out_data()
        dblMotobairitu = Val(strHs(Val("&h" & strLg) + 1))
        dblImabairitu = Val(strHs(Val("&h" & strLg1) + 1))
        dblX = (Val(strMoji(1)) * dblMotobairitu) / dblImabairitu
        dblY = (Val(strMoji(2)) * dblMotobairitu) / dblImabairitu
        intMoji_count = intMoji_count + 1
        With wbuff
            .Append(CStr(dblKiten_X))
            .Append(" ")
            .Append(CStr(dblKiten_Y))
            .Append(" ")
            .Append(CStr(dblX))
            .Append(" ")
            .Append(CStr(dblY))
            .Append(vbCrLf)
        End With
    End Sub

    ''' <summary>
    ''' Adds one column to str_Works; ReDim Preserve can only enlarge the last dimension, which is
    ''' why records run along it. A record with fewer than six space-separated fields throws, and
    ''' the Catch in Command1_Click ends the scan.
    ''' </summary>
    Public Sub Data_get()
        ReDim Preserve str_Works(6, UBound(str_Works, 2) + 1)
        intStr_count = 0
        While intStr_count <= 5
            str_Works(intStr_count, UBound(str_Works, 2)) = strMoji(intStr_count)
            intStr_count = intStr_count + 1
        End While
        str_Works(6, UBound(str_Works, 2)) = strLg1
        ' Drops the first character and every comma of field 5, keeping only the part of the label
        ' before its first space. Example: x1,250 becomes 1250, which the numeric pass can then
        ' read.
        str_Works(5, UBound(str_Works, 2)) = Replace(Mid(str_Works(5, UBound(str_Works, 2)), 2), ",", "")
    End Sub

    ''' <summary>
    ''' Same as Data_get but fills str_Works_2, the list for the second search text.
    ''' </summary>
    Public Sub Data_get_2()
        ReDim Preserve str_Works_2(6, UBound(str_Works_2, 2) + 1)
        intStr_count = 0
        While intStr_count <= 5
            str_Works_2(intStr_count, UBound(str_Works_2, 2)) = strMoji(intStr_count)
            intStr_count = intStr_count + 1
        End While
        str_Works_2(6, UBound(str_Works_2, 2)) = strLg1
        str_Works_2(5, UBound(str_Works_2, 2)) = Replace(Mid(str_Works_2(5, UBound(str_Works_2, 2)), 2), ",", "")
    End Sub

    ''' <summary>
    ''' Ends the application however the form is closed, including by its title bar.
    ''' </summary>
    Private Sub SearchForm_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Turning regex mode on clears exact match and CheckBox2, so regex mode always starts with
    ''' both off. Turning it off sets both back on.
    ''' </summary>
    Private Sub CheckBox8_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox8.CheckedChanged
        If CheckBox8.CheckState = CheckState.Checked Then
            CheckBox1.CheckState = CheckState.Unchecked
            CheckBox2.CheckState = CheckState.Unchecked
        Else
            CheckBox1.CheckState = CheckState.Checked
            CheckBox2.CheckState = CheckState.Checked
        End If
    End Sub

    ''' <summary>
    ''' CheckBox6 and CheckBox7 mirror each other, as do GroupBox4 and GroupBox5. The other box's
    ''' handler then fires once but finds its state already consistent, so the changes do not
    ''' recurse.
    ''' </summary>
    Private Sub CheckBox7_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox7.CheckedChanged
        If CheckBox7.CheckState = CheckState.Checked Then
            CheckBox6.CheckState = CheckState.Unchecked
            GroupBox4.Enabled = False
            GroupBox5.Enabled = True
        Else
            CheckBox6.CheckState = CheckState.Checked
            GroupBox4.Enabled = True
            GroupBox5.Enabled = False
        End If
    End Sub

    Private Sub CheckBox6_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox6.CheckedChanged
        If CheckBox6.CheckState = CheckState.Checked Then
            CheckBox7.CheckState = CheckState.Unchecked
            GroupBox4.Enabled = True
            GroupBox5.Enabled = False
        Else
            CheckBox7.CheckState = CheckState.Checked
            GroupBox4.Enabled = False
            GroupBox5.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Entering numeric mode also switches on CheckBox6, which in turn clears the range option.
    ''' Leaving it clears CheckBox6, which turns CheckBox7 back on.
    ''' </summary>
    Private Sub CheckBox5_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox5.CheckedChanged
        If CheckBox5.CheckState = CheckState.Checked Then
            CheckBox4.CheckState = CheckState.Unchecked
            GroupBox1.Enabled = False
            GroupBox2.Enabled = True
            CheckBox6.CheckState = CheckState.Checked
        Else
            CheckBox4.CheckState = CheckState.Checked
            GroupBox1.Enabled = True
            GroupBox2.Enabled = False
            CheckBox6.CheckState = CheckState.Unchecked
        End If
    End Sub

    ''' <summary>
    ''' The mirror of the CheckBox5 handler: text mode and numeric mode are always opposite.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox4.CheckedChanged
        If CheckBox4.CheckState = CheckState.Checked Then
            CheckBox5.CheckState = CheckState.Unchecked
            GroupBox1.Enabled = True
            GroupBox2.Enabled = False
        Else
            CheckBox5.CheckState = CheckState.Checked
            GroupBox1.Enabled = False
            GroupBox2.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The distance limit and second text apply only in pair mode, so they are editable only while
    ''' CheckBox3 is checked.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.CheckState = CheckState.Checked Then
            TextBox1.Enabled = True
            ComboBox2.Enabled = True
        Else
            TextBox1.Enabled = False
            ComboBox2.Enabled = False
        End If

    End Sub
End Class
End Namespace
