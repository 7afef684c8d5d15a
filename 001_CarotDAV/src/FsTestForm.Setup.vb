' Holds the setup and launch side of a test form for a file-system client. SetClient stores the
' client in pFS, copies each of its ability flags into a check box and puts the root URI into
' TextBox2, which SetUri can later replace. The button handlers build a Uri from TextBox2, clear
' the TextBox1 log, run a test, then write "OK" or the full exception text. RiEqual compares two
' ResourceInfo values, with check boxes choosing which extra field groups are included.
#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing.Imaging

Imports Valrador.Fs
Imports Valrador.Fs.Webdav

#End Region ' Imports

Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

#Region "Form"

    ''' <summary>
    ''' Both seeds come from the current millisecond (0 to 999), and seed2 is one higher so the two
    ''' always differ; at 345 ms, seed is 345 and seed2 is 346.
    ''' </summary>
    Private Sub FsTestForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.CarotDAV
        seed = DateTime.Now.Millisecond
        seed2 = seed + 1
    End Sub

    ''' <summary>
    ''' Passing Nothing empties the log; any other text is appended with CRLF. The caret then moves
    ''' to the end and the box scrolls so the newest line stays visible.
    ''' </summary>
    Private Sub Log(ByVal mes As String)
        If mes Is Nothing Then
            TextBox1.Text = ""
        Else
            TextBox1.Text &= mes & vbCrLf
        End If
        TextBox1.Select(TextBox1.Text.Length, 0)
        TextBox1.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Returns False at the first mismatch. The type, size, id and flag fields are always compared,
    ''' so with every check box cleared only they decide the result.
    ''' </summary>
    Private Function RiEqual(ByVal ri1 As ResourceInfo, ByVal ri2 As ResourceInfo) As Boolean
        If ri1.IsCollection <> ri2.IsCollection Then Return False

        If ri1.Size <> ri2.Size Then Return False
        If ri1.Id <> ri2.Id Then Return False
        If ri1.HasError <> ri2.HasError Then Return False
        If ri1.IsEncrypted <> ri2.IsEncrypted Then Return False
        If ri1.IsMinor <> ri2.IsMinor Then Return False
        If ri1.IsSplitted <> ri2.IsSplitted Then Return False

        ' CheckBoxR1 adds the three timestamps, CheckBoxR2 the permission flags and CheckBoxR3 the
        ' status text plus the SettingSupport contents check.
        If CheckBoxR1.Checked Then
            If ri1.CreationTime <> ri2.CreationTime Then Return False
            If ri1.LastAccessTime <> ri2.LastAccessTime Then Return False
            If ri1.LastModifiedTime <> ri2.LastModifiedTime Then Return False
        End If
        If CheckBoxR2.Checked Then
            If ri1.CanCopy <> ri2.CanCopy Then Return False
            If ri1.CanDelete <> ri2.CanDelete Then Return False
            If ri1.CanMove <> ri2.CanMove Then Return False
            If ri1.CanRename <> ri2.CanRename Then Return False
            If ri1.CanSetInfo <> ri2.CanSetInfo Then Return False
        End If
        If CheckBoxR3.Checked Then
            If ri1.StatusDescription <> ri2.StatusDescription Then Return False
            If SettingSupport.IsSameContents(ri1, ri2, True) = False Then Return False
        End If
        Return True

    End Function

#End Region ' Form

#Region "Client Functions"

    Public Sub SetClient(ByVal fs As FsBase, ByVal cm As CacheManager, ByVal downnormalization As UCSNormalization, ByVal uploadnormalization As UCSNormalization, ByVal root As Uri)
        pFS = fs
        TextBox2.Text = root.ToString
        ' Abilities
        CheckBoxL.Checked = pFS.Ability And FsAbility.Listing
        CheckBoxR.Checked = pFS.Ability And FsAbility.Read
        CheckBoxW.Checked = pFS.Ability And FsAbility.Write
        CheckBoxC.Checked = pFS.Ability And FsAbility.CreateCollection
        CheckBoxCP.Checked = pFS.Ability And FsAbility.Copy
        CheckBoxMV.Checked = pFS.Ability And FsAbility.Move
        CheckBoxRN.Checked = pFS.Ability And FsAbility.Rename
        CheckBoxLO.Checked = pFS.Ability And FsAbility.Lock
        CheckBoxOW.Checked = pFS.Ability And FsAbility.OverWriteFile
        CheckBoxLMT.Checked = pFS.Ability And FsAbility.LastModifiedTime
        CheckBoxCT.Checked = pFS.Ability And FsAbility.CreationTime
        CheckBoxLAT.Checked = pFS.Ability And FsAbility.LastAccessTime
        CheckBoxPR.Checked = pFS.Ability And FsAbility.PartialRead
        CheckBoxPW.Checked = pFS.Ability And FsAbility.PartialWrite
        CheckBoxPP.Checked = pFS.Ability And FsAbility.Property
        CheckBoxIG.Checked = pFS.Ability And FsAbility.IgnoreCase
        CheckBoxMoveOver.Checked = pFS.Ability And FsAbility.MoveOver
        CheckBoxCopyOver.Checked = pFS.Ability And FsAbility.CopyOver
        CheckBoxSameName.Checked = pFS.Ability And FsAbility.IgnoreSameName
    End Sub

    ''' <summary>
    ''' Only the URI text changes; pFS and the ability check boxes keep their values.
    ''' </summary>
    Public Sub SetUri(ByVal u As Uri)
        TextBox2.Text = u.ToString
    End Sub

#End Region ' Client Functions

#Region "Client Functions - Button Click Events"

    Private Sub ButtonClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub

    Private Sub ButtonClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonClear.Click
        TextBox1.Text = ""
    End Sub

    ''' <summary>
    ''' The typed URI is reduced to its root by UriUtil.GetRoot before the test. A malformed URI
    ''' makes New Uri throw, which is logged like any failure, and "OK" appears only when nothing
    ''' threw.
    ''' </summary>
    Private Sub ButtonGetInfoRoot_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonGetInfoRoot.Click
        Me.Log(Nothing)
        Try
            Me.GetInfoTest(UriUtil.GetRoot(New Uri(TextBox2.Text)))
            Me.Log("OK")
        Catch ex As Exception
            Me.Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the root test, but the typed URI is used unchanged.
    ''' </summary>
    Private Sub ButtonGetInfoBasic_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonGetInfoBasic.Click
        Me.Log(Nothing)
        Try
            Me.GetInfoTest(New Uri(TextBox2.Text))
            Me.Log("OK")
        Catch ex As Exception
            Me.Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Lists entries under the typed URI; a test failure replaces "OK" with the exception text.
    ''' </summary>
    Private Sub ButtonGetEntries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonGetEntries.Click
        Me.Log(Nothing)
        Try
            Me.GetEntriesTest(New Uri(TextBox2.Text))
            Me.Log("OK")
        Catch ex As Exception
            Me.Log(ex.ToString)
        End Try
    End Sub

#End Region ' Client Functions - Button Click Events

#Region "Form Designer"

#End Region ' Form Designer

End Class
