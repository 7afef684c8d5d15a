' Declares the controls of a Windows Forms test form, the file-system object pFS, and tables of
' sample file-name parts. The buttons and check boxes are declared WithEvents, so any method of
' this partial class can bind to their events with a Handles clause. Each name and extension array
' groups sample strings by the kind of characters they contain: plain ASCII, spaces, symbols, long
' text and non-Latin scripts. The constructor builds the controls, and Dispose releases the
' component container before the base form.
Imports Valrador.Fs

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FsTestForm
    Inherits System.Windows.Forms.Form

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ButtonClose As System.Windows.Forms.Button
    Friend WithEvents ButtonGetInfoBasic As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ButtonGetEntries As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents ButtonClear As System.Windows.Forms.Button
    Friend WithEvents ButtonGetInfoRoot As System.Windows.Forms.Button
    Friend WithEvents ButtonCreate As System.Windows.Forms.Button
    Friend WithEvents ButtonCopy As System.Windows.Forms.Button
    Friend WithEvents ButtonMove As System.Windows.Forms.Button
    Friend WithEvents ButtonWrite As System.Windows.Forms.Button
    Friend WithEvents ButtonWriteResume As System.Windows.Forms.Button
    Friend WithEvents ButtonRead As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonDelete As System.Windows.Forms.Button
    Friend WithEvents CheckBoxF4 As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxF6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxE1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF7 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxR3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxR1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxR2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxF8 As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxExceptChar As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxFileSize As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxL As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxR As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxW As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxC As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCP As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMV As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRN As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLO As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLMT As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCT As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLAT As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxPR As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxPW As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxPP As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxIG As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxF9 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxE0 As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonWriteOver As System.Windows.Forms.Button
    Friend WithEvents CheckBoxOW As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSetTimes As System.Windows.Forms.Button
    Friend WithEvents CheckBoxFT As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ButtonCopyOverWrite As System.Windows.Forms.Button
    Friend WithEvents ButtonMoveOverWrite As System.Windows.Forms.Button
    Friend WithEvents CheckBoxMoveOver As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxCopyOver As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSameName As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button

    Private pFS As FsBase
    ''' <summary>
    ''' "testtest" and "TESTTEST" differ only in letter case, so on a case-insensitive store they
    ''' name the same entry.
    ''' </summary>
    Private Name_asc() As String = New String() {"testtest", "TESTTEST", "TEST0123"}
    ''' <summary>
    ''' The first entry has spaces inside the name and the second ends with a trailing space.
    ''' </summary>
    Private Name_space() As String = New String() {"t e s t", "test "}
    Private Name_long() As String = New String() {"This is a test long filename for CarotDAV"}
    Private Name_symbol1() As String = New String() {"!$'()", "+,-.;=@[", "]^_`{}"}
    ''' <summary>
    ''' In Visual Basic a doubled quote is one character, so the first string is the three
    ''' characters " * :, and together the two entries hold all nine characters that Windows forbids
    ''' in file names.
    ''' </summary>
    Private Name_symbol2() As String = New String() {"""*:", "<>?\|"}
    ''' <summary>
    ''' #, % and &amp; carry special meaning in URLs: fragment start, percent escape and query
    ''' separator.
    ''' </summary>
    Private Name_symbol3() As String = New String() {"#%&~"}
    ''' <summary>
    ''' Mixes a Greek letter, kana, kanji and circled digits, all outside ASCII.
    ''' </summary>
    Private Name_uni() As String = New String() {"Φ", "あイ一丁③", "①②③④", "纊褜云鍈柿蓜"}
    Private Name_longuni() As String = New String() {"これはCarotDAVのテストで用いるファイルです。"}
    ''' <summary>
    ''' Unlike Name_space, the space here comes first, giving a leading space.
    ''' </summary>
    Private Name_bwspace() As String = New String() {" test"}

    Private Ext_none() As String = New String() {""}
    Private Ext_txt() As String = New String() {".txt", ".doc", ".xls", ".pdf"}
    Private Ext_zip() As String = New String() {".zip", ".rar"}
    Private Ext_data() As String = New String() {".dat", ".cpp"}
    Private Ext_bin() As String = New String() {".exe", ".com", ".db", ".info"}
    Private Ext_uni() As String = New String() {".もふ", ".①"}
    ''' <summary>
    ''' Each entry has several dots, so the text after the last dot differs from the text after the
    ''' first. For example, ".tar.gz" ends in ".gz".
    ''' </summary>
    Private Ext_multi() As String = New String() {".tar.gz", ".txt.txt.txt", ".exe.com.bin.doc"}

    ''' <summary>
    ''' 10240 is 10 × 1024.
    ''' </summary>
    Private DefFileSize As Long = 10240

    Private seed As Integer
    Private seed2 As Integer

    ''' <summary>
    ''' InitializeComponent creates and assigns the controls. Until it runs, every WithEvents
    ''' control field is Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if releasing the components throws.
        Try
            ' disposing is False on the finalizer path, where managed objects must not be touched.
            ' components stays Nothing when the designer added no component that needs disposal.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
