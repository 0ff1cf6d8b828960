Imports Project1

''' <summary>
''' Each test builds fresh FormDriver folders from Drawing, so files written by one test never reach
''' another.
''' </summary>
Public Class SearchFormTests
    ''' <summary>
    ''' Group 0 holds ABC and ABCD. After lg1, group 1 holds ABC, an XYZ 100 units to its right, and
    ''' two numeric labels. The first two numbers of each ch line reappear as the hit coordinates.
    ''' </summary>
    Private Shared ReadOnly Drawing As String() = {
        "ch 100 200 1 0 ""ABC",
        "ch 300 400 1 0 ""ABCD",
        "lg1",
        "ch 1000 2000 1 0 ""ABC",
        "ch 1100 2000 1 0 ""XYZ",
        "ch 5000 5000 1 0 ""1,250",
        "ch 6000 6000 1 0 ""300"}

    <Fact>
    Public Sub StartFillsTheFormFromBothHistoryFiles()
        Dim driver As New FormDriver(Drawing)
        Dim items1 As String() = Nothing, items2 As String() = Nothing
        Dim distance As String = Nothing, states As CheckState() = Nothing
        driver.Run(Sub(form)
                       items1 = form.ComboBox1.Items.Cast(Of String)().ToArray()
                       items2 = form.ComboBox2.Items.Cast(Of String)().ToArray()
                       distance = form.TextBox1.Text
                       states = {form.CheckBox1.CheckState, form.CheckBox2.CheckState, form.CheckBox3.CheckState}
                   End Sub, Function(form) form.Command2)
        Assert.Equal({"ABC", "XYZ"}, items1)
        Assert.Equal({"DEF"}, items2)
        Assert.Equal("10", distance)
        Assert.Equal({CheckState.Checked, CheckState.Unchecked, CheckState.Unchecked}, states)
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub TextSearchWritesRescaledHitsAndSavesTheHistory()
        Dim driver As New FormDriver(Drawing)
        ' Whole labels only, width-blind: the full-width text finds both ABC labels.
        driver.Run(Sub(form) form.ComboBox1.Text = "ＡＢＣ")
        ' Group 0 is at the header scale of 100, so 100 200 is written as is. Group 1 is at scale
        ' 50, so 1000 2000 is multiplied by 100/50 = 2 and becomes 2000 4000. The 12 34 at the
        ' start of each line are the last two numbers of the hp1 header line.
        Assert.Equal("12 34 100 200" & vbCrLf & "12 34 2000 4000" & vbCrLf, driver.ReadFile("temp.txt"))
        Assert.Equal({"【 ＡＢＣ 】  2  個見つかりました。"}, driver.Messages)
        ' History is newest first. Width-blind matching still keeps the full-width text as its own
        ' entry ahead of ABC.
        Assert.Equal("ＡＢＣ" & vbCrLf & "ABC" & vbCrLf & "XYZ" & vbCrLf, driver.ReadFile("jms.dat"))
        ' The flags are written back padded with spaces, so "1" becomes " 1 ".
        Assert.Equal("10" & vbCrLf & " 1 " & vbCrLf & " 0 " & vbCrLf & " 0 " & vbCrLf & "DEF" & vbCrLf, driver.ReadFile("jms_2.dat"))

        ' A substring search also finds ABCD; with widths told apart the full-width text finds nothing.
        Dim substring As New FormDriver(Drawing)
        substring.Run(Sub(form) form.CheckBox1.CheckState = CheckState.Unchecked)
        ' The search becomes a substring search: ABC twice plus ABCD gives 3 lines.
        Assert.Equal(3, substring.ReadFile("temp.txt").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        Dim strict As New FormDriver(Drawing)
        ' Answering No to the "search again" question is the opposite of the Yes in the pair test
        ' that keeps the form open.
        strict.Answer = DialogResult.No
        strict.Run(Sub(form)
                       form.ComboBox1.Text = "ＡＢＣ"
                       form.CheckBox2.CheckState = CheckState.Checked
                   End Sub)
        Assert.Equal({"【 ＡＢＣ 】  は見つかりませんでした。" & vbCrLf & vbCrLf & "他の文字を検索しますか？。"}, strict.Messages)
        ' A search that finds nothing writes no temp.txt.
        Assert.Null(strict.ReadFile("temp.txt"))
    End Sub

    <Fact>
    Public Sub EmptySearchTextIsRefused()
        Dim driver As New FormDriver(Drawing)
        driver.Run(Sub(form) form.ComboBox1.Text = "")
        ' The refusal must come first. The asserts below check that neither temp.txt nor the
        ' history changed.
        Assert.Equal("空白です。", driver.Messages.First())
        Assert.Null(driver.ReadFile("temp.txt"))
        Assert.Equal("ABC" & vbCrLf & "XYZ" & vbCrLf, driver.ReadFile("jms.dat"))
    End Sub

    <Fact>
    Public Sub PairSearchFindsTextTwoNearTextOne()
        Dim driver As New FormDriver(Drawing)
        driver.Answer = DialogResult.Yes
        driver.Run(Sub(form)
                       form.CheckBox3.CheckState = CheckState.Checked
                       ' A pair not found, answered Yes, leaves the form open for the next search.
                       form.ComboBox2.Text = "ZZZ"
                       ' This inner click runs inside prepare, so the failed ZZZ search happens
                       ' before Run's own click searches for XYZ.
                       form.Command1.PerformClick()
                       form.ComboBox2.Text = "XYZ"
                   End Sub)
        ' Only the ABC of group 1 lies within 10 mm of paper from XYZ, counted once.
        Assert.Equal("12 34 2200 4000 " & vbCrLf, driver.ReadFile("temp.txt"))
        ' The found message separates its parts with vbCr only, while the not-found message uses
        ' vbCrLf.
        Assert.Equal({"【 ABC + ZZZ 】  は見つかりませんでした。" & vbCrLf & vbCrLf & "他の文字を検索しますか？。",
                      "【 ABC + XYZ 】" & vbCr & vbCr & "1  個見つかりました。"}, driver.Messages)
        ' XYZ is placed above ZZZ because it was searched later. The fourth flag is now " 1 "
        ' because CheckBox3 was saved as checked. StartsWith leaves the rest of the list
        ' unchecked.
        Assert.StartsWith("10" & vbCrLf & " 1 " & vbCrLf & " 0 " & vbCrLf & " 1 " & vbCrLf & "XYZ" & vbCrLf & "ZZZ" & vbCrLf & "DEF", driver.ReadFile("jms_2.dat"))

        ' An empty distance finds no pair.
        Dim noDistance As New FormDriver(Drawing)
        noDistance.Answer = DialogResult.No
        noDistance.Run(Sub(form)
                           form.CheckBox3.CheckState = CheckState.Checked
                           form.ComboBox2.Text = "XYZ"
                           form.TextBox1.Text = ""
                       End Sub)
        Assert.Equal({"【 ABC + XYZ 】  は見つかりませんでした。" & vbCrLf & vbCrLf & "他の文字を検索しますか？。"}, noDistance.Messages)
    End Sub

    <Fact>
    Public Sub RegularExpressionSearch()
        Dim driver As New FormDriver(Drawing)
        driver.Run(Sub(form)
                       ' In regular expression mode, ^A.*D$ matches only ABCD, which is in group 0
                       ' at 300 400, so it is not rescaled.
                       form.CheckBox8.CheckState = CheckState.Checked
                       form.ComboBox1.Text = "^A.*D$"
                   End Sub)
        Assert.Equal("12 34 300 400" & vbCrLf, driver.ReadFile("temp.txt"))

        Dim pair As New FormDriver(Drawing)
        pair.Run(Sub(form)
                     form.CheckBox8.CheckState = CheckState.Checked
                     form.CheckBox3.CheckState = CheckState.Checked
                     ' ^AB.$ matches both ABC labels but not ABCD, and ^X matches XYZ, which gives
                     ' the same single pair as the plain pair search.
                     form.ComboBox1.Text = "^AB.$"
                     form.ComboBox2.Text = "^X"
                 End Sub)
        Assert.Equal("12 34 2200 4000 " & vbCrLf, pair.ReadFile("temp.txt"))
    End Sub

    <Fact>
    Public Sub NumericModeFindsMaximumMinimumAndRange()
        Dim maximum As New FormDriver(Drawing)
        ' "1,250" is read as 1250 and beats 300. The hit is expected at 5000 5000 as written,
        ' without the doubling that text hits in group 1 get.
        maximum.Run(Sub(form) form.CheckBox5.CheckState = CheckState.Checked)
        Assert.Equal("12 34 5000 5000" & vbCrLf, maximum.ReadFile("temp.txt"))
        Assert.Equal("最大値は、【 1250 】  です。", maximum.Messages.Single())

        Dim minimum As New FormDriver(Drawing)
        minimum.Run(Sub(form)
                        form.CheckBox5.CheckState = CheckState.Checked
                        form.RadioButton2.Checked = True
                    End Sub)
        ' RadioButton2 switches to the minimum, and 300 is below 1250.
        Assert.Equal("最小値は、【 300 】  です。", minimum.Messages.Single())

        Dim range As New FormDriver(Drawing)
        range.Run(Sub(form)
                      form.CheckBox5.CheckState = CheckState.Checked
                      ' A range of 200 to 400 keeps 300 and drops 1250, so only 6000 6000 is
                      ' written.
                      form.CheckBox7.CheckState = CheckState.Checked
                      form.TextBox2.Text = "200"
                      form.TextBox3.Text = "400"
                  End Sub)
        Assert.Equal("12 34 6000 6000" & vbCrLf, range.ReadFile("temp.txt"))
    End Sub

    <Fact>
    Public Sub RangeWhoseUpperBoundIsNotAboveTheLowerIsRefused()
        Dim driver As New FormDriver(Drawing)
        driver.Run(Sub(form)
                       form.CheckBox5.CheckState = CheckState.Checked
                       form.CheckBox7.CheckState = CheckState.Checked
                       form.TextBox2.Text = "400"
                       ' Equal bounds are refused: the upper bound must be strictly greater than
                       ' the lower.
                       form.TextBox3.Text = "400"
                   End Sub)
        Assert.Equal({"範囲値の指定が不正です。"}, driver.Messages)
        Assert.Null(driver.ReadFile("temp.txt"))
    End Sub

    <Fact>
    Public Sub CancelClosesWithoutWriting()
        Dim driver As New FormDriver(Drawing)
        Dim closed As Boolean = False
        ' FormClosed firing shows that Command2 closes the form, and the asserts below show it
        ' writes nothing.
        driver.Run(Sub(form) AddHandler form.FormClosed, Sub() closed = True, Function(form) form.Command2)
        Assert.True(closed)
        Assert.Null(driver.ReadFile("temp.txt"))
        Assert.Equal("ABC" & vbCrLf & "XYZ" & vbCrLf, driver.ReadFile("jms.dat"))
    End Sub

    <Fact>
    Public Sub OptionBoxesKeepEachOtherConsistent()
        Dim driver As New FormDriver(Drawing)
        Dim seen As New List(Of Boolean)
        driver.Run(Sub(form)
                       form.CheckBox5.CheckState = CheckState.Checked
                       seen.AddRange({form.CheckBox4.Checked, form.GroupBox1.Enabled, form.GroupBox2.Enabled, form.CheckBox6.Checked})
                       form.CheckBox7.CheckState = CheckState.Checked
                       seen.AddRange({form.CheckBox6.Checked, form.GroupBox4.Enabled, form.GroupBox5.Enabled})
                       form.CheckBox4.CheckState = CheckState.Checked
                       seen.AddRange({form.CheckBox5.Checked, form.GroupBox1.Enabled})
                       form.CheckBox8.CheckState = CheckState.Checked
                       seen.AddRange({form.CheckBox1.Checked, form.CheckBox2.Checked})
                       form.CheckBox3.CheckState = CheckState.Checked
                       seen.AddRange({form.TextBox1.Enabled, form.ComboBox2.Enabled})
                   End Sub, Function(form) form.Command2)
        ' One row per step above: CheckBox5 clears CheckBox4, disables GroupBox1 and sets
        ' CheckBox6. CheckBox7 clears CheckBox6 and swaps GroupBox4 for GroupBox5. CheckBox4
        ' clears CheckBox5 and re-enables GroupBox1. CheckBox8 clears CheckBox1 and CheckBox2.
        ' CheckBox3 enables the distance and second text.
        Assert.Equal({False, False, True, True,
                      False, False, True,
                      False, True,
                      False, False,
                      True, True}, seen)
    End Sub
End Class
