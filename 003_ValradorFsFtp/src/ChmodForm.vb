''' <summary>
''' Lets the user change the permission bits of several remote resources at once, using one check
''' box per bit. On load it re-reads each target's octal "permission" property through a client from
''' the connection setting. It combines the values so that each box shows Checked, Unchecked or
''' Indeterminate (the targets disagree). Calc turns the boxes back into an enabled mask and a
''' decided mask. The OK handler applies only the decided bits to each target and keeps its other
''' bits. Failed reads or writes reset the connection and offer Abort, Retry or Ignore.
''' </summary>
Public Class ChmodForm
    ''' <summary>
    ''' Must be set before the form loads. Load replaces it with the freshly read infos of the
    ''' targets that could be read, so OK works on those values.
    ''' </summary>
    Public targets() As ResourceInfo
    ''' <summary>
    ''' Must be set before the form loads; Load asks it for the client used by both Load and OK.
    ''' </summary>
    Public setting As ConnectionSettingBase

    ''' <summary>
    ''' Declared As Object, so GetInfo, ResetConnection and Chmod are bound at run time. It is
    ''' shared between Load and the OK handler.
    ''' </summary>
    Private pfs As Object

    Private Sub ChmodForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pfs = setting.GetClient()

        Dim ts As New List(Of ResourceInfo)
        Dim permission As Integer
        ' Retry re-reads the same index, Ignore drops that target from the list, and Abort closes
        ' the form.
        For i As Integer = 0 To targets.Length - 1

            Try
                Dim t As ResourceInfo = pfs.GetInfo(targets(i).Id.Uri)

                ' Parses the property as an octal string, so "755" gives &H1ED. A missing or
                ' malformed value throws and lands in the Catch like a failed read.
                permission = Convert.ToInt32(t.Properties("permission").Value, 8)
                ts.Add(t)
            Catch ex As Exception
                pfs.ResetConnection()
                Dim r As DialogResult = MessageBox.Show("Error occurred during confirming permission. file:" & targets(i).Id.Uri.ToString(), "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)

                If (r = Windows.Forms.DialogResult.Retry) Then
                    ' Undoes the increment that Next is about to make, so the same index is read
                    ' again.
                    i -= 1
                ElseIf (r = Windows.Forms.DialogResult.Abort) Then
                    Me.Close()
                    Exit Sub
                End If
            End Try
        Next

        ' Every read failed or was ignored, so there is nothing to edit.
        If ts.Count = 0 Then
            Me.Close()
            Exit Sub
        End If

        targets = ts.ToArray()
        MyBase.Text = "Chmode to " & targets.Length.ToString() & " file(s)"

        Dim sameBits As Integer = 0
        Dim allBit As Integer = 0
        Dim targetEx As String = ""
        For Each target As ResourceInfo In targets
            targetEx += target.Id.Uri.ToString() & vbCrLf

            permission = Convert.ToInt32(target.Properties("permission").Value, 8)
            ' sameBits keeps the bits on which every target so far agrees. On the first pass both
            ' values are 0, so the second term makes it all ones. After that the first term clears
            ' any bit where this permission differs from the others. For example, 755 (&H1ED) then
            ' 644 (&H1A4) give sameBits = Not &H49, so the three execute bits &H40, &H8 and &H1
            ' are mixed.
            sameBits = ((sameBits And Not (allBit Xor permission)) Or (Not sameBits And Not allBit))

            allBit = permission Or allBit
        Next

        TextBox1.Text = targetEx

        Dim st As CheckState

        ' Each box follows the same rule, and the Indeterminate test comes second so it wins.
        ' Continuing 755/644: bit &H40 is in allBit but not in sameBits, so it is Indeterminate.
        ' Bit &H10 is in neither target, so it is Unchecked.
        st = CheckState.Checked
        If ((allBit And &H100) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H100) = &H0) Then st = CheckState.Indeterminate
        CheckBox1.CheckState = st


        st = CheckState.Checked
        If ((allBit And &H80) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H80) = &H0) Then st = CheckState.Indeterminate
        CheckBox2.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H40) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H40) = &H0) Then st = CheckState.Indeterminate
        CheckBox3.CheckState = st

        st = CheckState.Checked

        If ((allBit And &H20) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H20) = &H0) Then st = CheckState.Indeterminate
        CheckBox5.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H10) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H10) = &H0) Then st = CheckState.Indeterminate
        CheckBox6.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H8) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H8) = &H0) Then st = CheckState.Indeterminate
        CheckBox7.CheckState = st


        st = CheckState.Checked
        If ((allBit And &H4) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H4) = &H0) Then st = CheckState.Indeterminate
        CheckBox9.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H2) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H2) = &H0) Then st = CheckState.Indeterminate
        CheckBox10.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H1) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H1) = &H0) Then st = CheckState.Indeterminate
        CheckBox11.CheckState = st


        ' These three boxes cover the fourth octal digit (4000, 2000, 1000). The nine boxes above
        ' cover the lower three digits in groups of three.
        st = CheckState.Checked
        If ((allBit And &H800) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H800) = &H0) Then st = CheckState.Indeterminate
        CheckBox4.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H400) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H400) = &H0) Then st = CheckState.Indeterminate
        CheckBox8.CheckState = st

        st = CheckState.Checked
        If ((allBit And &H200) = &H0) Then st = CheckState.Unchecked
        If ((sameBits And &H200) = &H0) Then st = CheckState.Indeterminate
        CheckBox12.CheckState = st

        ' With one target, sameBits is all ones, so no box can start Indeterminate. Turning off
        ' ThreeState stops the user from clicking into that state.
        If targets.Length = 1 Then
            CheckBox1.ThreeState = False
            CheckBox2.ThreeState = False
            CheckBox3.ThreeState = False
            CheckBox4.ThreeState = False

            CheckBox5.ThreeState = False
            CheckBox6.ThreeState = False
            CheckBox7.ThreeState = False
            CheckBox8.ThreeState = False

            CheckBox9.ThreeState = False
            CheckBox10.ThreeState = False
            CheckBox11.ThreeState = False
            CheckBox12.ThreeState = False
        End If

        ' Setting the check states above already fires Calc through the change handler. This call
        ' makes sure TextBox2 is filled even if no state changed.
        Calc()
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim vs As Integer() = Calc()

        Dim enabled As Integer = vs(0)
        Dim decided As Integer = vs(1)

        Dim permission As Integer

        For Each target As ResourceInfo In targets
            permission = Convert.ToInt32(target.Properties("permission").Value, 8)

            ' Decided bits take the box value, and undecided bits, including any above &HFFF, keep
            ' the target's own value. Continuing 755/644 with no edits: decided = &HFBF and
            ' enabled = &H1A4, so 755 becomes &H1E4 (744) and 644 stays 644.
            permission = (decided And enabled) Or (Not decided And permission)

            ' Loops only to support Retry. A success leaves through the Exit While after Chmod.
            While True
                Try
                    pfs.Chmod(target.Id, permission)
                    Exit While
                Catch ex As Exception
                    pfs.ResetConnection()
                    Dim r As DialogResult = MessageBox.Show("Error occurred during updating permission. file:" & target.Id.Uri.ToString(), "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
                    If (r = Windows.Forms.DialogResult.Retry) Then
                        ' Repeats Chmod on the same target after the connection reset.
                        Continue While
                    ElseIf (r = Windows.Forms.DialogResult.Abort) Then
                        Me.Close()
                        Exit Sub
                    End If
                End Try
                ' Reached only when the user picks Ignore, so the target is skipped and the loop
                ' moves on.
                Exit While
            End While
        Next
        ' Set only after every target was written or ignored; the Abort path closes without
        ' setting it.
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Close()
    End Sub

    ''' <summary>
    ''' Any box change recalculates so TextBox2 keeps showing the current mode.
    ''' </summary>
    Private Sub CheckBox_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckStateChanged, CheckBox10.CheckStateChanged, CheckBox11.CheckStateChanged, CheckBox12.CheckStateChanged, CheckBox2.CheckStateChanged, CheckBox3.CheckStateChanged, CheckBox4.CheckStateChanged, CheckBox5.CheckStateChanged, CheckBox6.CheckStateChanged, CheckBox7.CheckStateChanged, CheckBox8.CheckStateChanged, CheckBox9.CheckStateChanged
        Calc()
    End Sub

    ''' <summary>
    ''' Returns {enabled bits, decided bits}. The second value is set for every box that is not
    ''' Indeterminate. An Indeterminate box adds to neither value.
    ''' </summary>
    Private Function Calc() As Integer()
        Dim enableC As Integer = 0
        Dim decidedC As Integer = 0

        ' Both masks only ever hold bits within &HFFF, and every enabled bit is also a decided
        ' bit, because a Checked box is never Indeterminate.
        enableC += If(CheckBox1.CheckState = Windows.Forms.CheckState.Checked, &H100, &H0)
        enableC += If(CheckBox2.CheckState = Windows.Forms.CheckState.Checked, &H80, &H0)
        enableC += If(CheckBox3.CheckState = Windows.Forms.CheckState.Checked, &H40, &H0)
        enableC += If(CheckBox5.CheckState = Windows.Forms.CheckState.Checked, &H20, &H0)
        enableC += If(CheckBox6.CheckState = Windows.Forms.CheckState.Checked, &H10, &H0)
        enableC += If(CheckBox7.CheckState = Windows.Forms.CheckState.Checked, &H8, &H0)
        enableC += If(CheckBox9.CheckState = Windows.Forms.CheckState.Checked, &H4, &H0)
        enableC += If(CheckBox10.CheckState = Windows.Forms.CheckState.Checked, &H2, &H0)
        enableC += If(CheckBox11.CheckState = Windows.Forms.CheckState.Checked, &H1, &H0)


        enableC += If(CheckBox4.CheckState = Windows.Forms.CheckState.Checked, &H800, &H0)
        enableC += If(CheckBox8.CheckState = Windows.Forms.CheckState.Checked, &H400, &H0)
        enableC += If(CheckBox12.CheckState = Windows.Forms.CheckState.Checked, &H200, &H0)

        decidedC += If(CheckBox1.CheckState <> Windows.Forms.CheckState.Indeterminate, &H100, &H0)
        decidedC += If(CheckBox2.CheckState <> Windows.Forms.CheckState.Indeterminate, &H80, &H0)
        decidedC += If(CheckBox3.CheckState <> Windows.Forms.CheckState.Indeterminate, &H40, &H0)
        decidedC += If(CheckBox5.CheckState <> Windows.Forms.CheckState.Indeterminate, &H20, &H0)
        decidedC += If(CheckBox6.CheckState <> Windows.Forms.CheckState.Indeterminate, &H10, &H0)
        decidedC += If(CheckBox7.CheckState <> Windows.Forms.CheckState.Indeterminate, &H8, &H0)
        decidedC += If(CheckBox9.CheckState <> Windows.Forms.CheckState.Indeterminate, &H4, &H0)
        decidedC += If(CheckBox10.CheckState <> Windows.Forms.CheckState.Indeterminate, &H2, &H0)
        decidedC += If(CheckBox11.CheckState <> Windows.Forms.CheckState.Indeterminate, &H1, &H0)


        decidedC += If(CheckBox4.CheckState <> Windows.Forms.CheckState.Indeterminate, &H800, &H0)
        decidedC += If(CheckBox8.CheckState <> Windows.Forms.CheckState.Indeterminate, &H400, &H0)
        decidedC += If(CheckBox12.CheckState <> Windows.Forms.CheckState.Indeterminate, &H200, &H0)

        ' Shown in octal. Indeterminate boxes count as 0 here, so the display can differ from what
        ' some targets will actually receive.
        TextBox2.Text = Convert.ToString(enableC, 8)
        Return New Integer() {enableC, decidedC}
    End Function
End Class
