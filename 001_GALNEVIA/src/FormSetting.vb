<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents CheckBoxSetOtpLock As CheckBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ComboBoxReadUidLength As ComboBox
    Friend WithEvents CheckBoxReadUid As CheckBox
    Friend WithEvents Panel2 As Panel
    Friend WithEvents PanelAccessMemory As Panel
    Friend WithEvents CheckBoxAccessMemory As CheckBox
    Friend WithEvents PanelLockOtp As Panel
    Friend WithEvents TextBoxSetOtpLock As TextBox
    Friend WithEvents CheckBoxCheckBadBlockByOne As CheckBox

    'send message to mainform
    ''' <summary>
    ''' The fields below start as Nothing, False or 0 until code assigns them, so readers must
    ''' handle those starting values.
    ''' </summary>
    Private mDev As UP2013Module.ModuleDLL.gDeviceStructure
    Private mMaster As Boolean
    Private mAppIniFileName As String

    Private mOpt As UP2013Module.ModuleDLL.gOptionStructure
    ''' <summary>
    ''' mOk stays False unless code sets it, so an exit path that never sets it leaves False.
    ''' </summary>
    Private mOk As Boolean
    Private mProNo As Integer
    Private mLanguage As String
    Private mRep As UP2013Module.ModuleDLL.gReportStructure
    Private mShowType As String

    ''' <summary>
    ''' mBusy starts as True, so the guarded handlers stay quiet while InitializeComponent sets the
    ''' controls; FormSetting_Shown clears it.
    ''' </summary>
    Private mBusy As Boolean = True
    Private mAppIni As ModuleApp.AppIniStructure
    Private mTipType As String
    Private mFormCloseType As String
    Private mShowAbout As Boolean
    Private mCheckAppRmi As Integer
    Private frmMsg As New FormMsgBox
End Class
