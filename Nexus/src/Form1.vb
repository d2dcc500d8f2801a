' Holds the main window's state: designer controls, session and login details, a default workspace
' layout, prompt text, task and upload queues, timers, and lookup tables for audio splitting and
' file naming.
Imports System.Collections.Concurrent
Namespace Nexus
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class Form1
    Inherits Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods subscribe to these controls' events through Handles clauses; each
    ''' field stays Nothing until it is assigned.
    ''' </summary>
    Friend WithEvents Status_Main As StatusStrip
    Friend WithEvents pnl_Sidebar As Panel
    Friend WithEvents pnl_Main As Panel
    Friend WithEvents flp_SidePanel As FlowLayoutPanel
    Friend WithEvents txt_Username As TextBox
    Friend WithEvents txt_Password As TextBox
    Friend WithEvents btn_LogInOut As Button
    Friend WithEvents lbl_LoginStatus As Label
    Friend WithEvents Tabs_Container As ClosableTabControl
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents pb_MainMenu As PictureBox
    Friend WithEvents YesNoMaybe As ImageList
    Friend WithEvents smallicons As ImageList
    Friend WithEvents tmr_refresh As Timer
    Friend WithEvents tmr_CheckForUpdates As Timer
    Friend WithEvents ntf_Main As NotifyIcon

    ''' <summary>
    ''' Read once per form instance from the version metadata of the assembly that contains Form1.
    ''' </summary>
    Dim ApplicationVersion As System.Version = GetType(Form1).Assembly.GetName().Version
    Public useAudioPreprocessing As Boolean
    Public audioPreprocessingMethod As AudioPrepPreset
    Public CardiChunkingStrategy As ChunkingStrategies
    ''' <summary>
    ''' All three are in seconds, and the direct limit equals stride plus overlap (600 + 15 = 615).
    ''' </summary>
    Private Const QuaraNoDirectTranscriptionLimitSeconds As Double = 615.0
    Private Const QuaraNoChunkStrideSeconds As Double = 600.0
    Private Const QuaraNoChunkOverlapSeconds As Double = 15.0

    ''' <summary>
    ''' JSON built by concatenation, where doubled quotes are VB escapes. It names the layout
    ''' "Default" and has four rows of cells holding 3, 2, 2 and 2 cells. Each cell carries a class,
    ''' a subclass and a display title.
    ''' </summary>
    Dim testLayout As String = "{""Name"":""Default"",""Rows"":[" &
        "{""cells"":[{""class"":""Information"",""subclass"":""HearingInfo"",""title"":""Hearing Info""},{""class"":""Information"",""subclass"":""Participants"",""title"":""Participants""},{""class"":""Information"",""subclass"":""GenericInfo"",""title"":""Information""}]}," &
        "{""cells"":[{""class"":""Library"",""subclass"":""AudioVideo"",""title"":""Audio""},{""class"":""Library"",""subclass"":""Document"",""title"":""Documents""}]}," &
        "{""cells"":[{""class"":""Library"",""subclass"":""Documentation"",""title"":""Documentation""},{""class"":""Library"",""subclass"":""Generic"",""title"":""Files""}]}," &
        "{""cells"":[{""class"":""List"",""subclass"":""SpellingList"",""title"":""Spellings""},{""class"":""List"",""subclass"":""Glossary"",""title"":""Glossary""}]}]}"
    Dim testLayout2 As String
    Dim testLayout3 As String
    Dim testLayout4 As String
    Dim promptsForJob As PromptSet
    Dim LKGV_BeautyPass As String
    Dim LKGV_BeautyPass_IA As String
    Dim LKGV_BeautyPass_IB As String
    Dim LKGV_AuditPass As String
    Dim LKGV_MarkupPass As String
    Dim LKGV_FormattingPass As String
    Dim LKGV_PromptInsert_Bolded As String
    Dim LKGV_PromptInsert_Unbolded As String
    Dim USE_DIARIZATION As Boolean
    Dim LKGV_BeautyPass_D As String
    Dim LKGV_AuditPass_D As String
    Dim LKGV_FormattingPass_D As String
    Public LKGV_Transcription_EN_UnilingualConfirmed As String
    Public LKGV_Transcription_EN_UnilingualDominant As String
    Public LKGV_Transcription_EN_BilingualActive As String
    Public LKGV_Transcription_FR_UnilingualConfirmed As String
    Public LKGV_Transcription_FR_UnilingualDominant As String
    Public LKGV_Transcription_FR_BilingualActive As String
    Public UpdateInProgress As Boolean
    Public RefreshInProgress As Boolean
    Public RefreshInterval As Double = 60000
    ''' <summary>
    ''' These initial values are copied from application settings when the form is constructed, so
    ''' later changes to the settings do not reach these fields.
    ''' </summary>
    Public SiteURL As String = My.Settings.SiteURL
    Public ApiPath As String = My.Settings.ApiPath
    Public ServerTimeout As Integer
    Friend OPENAI_API_KEY As String = My.Settings.OpenAiApiKey
    ''' <summary>
    ''' Generic sans-serif at size 12; with this constructor the size is in points.
    ''' </summary>
    Public DefaultListViewFont As New Font(FontFamily.GenericSansSerif, 12)
    Public DoubleClickAction As String = "Open"
    Public JobListDateFormat As DateDisplayFormats
    Public JobListStyle As JobListStyles
    Public JobListSortBy As CompactView.GroupByCriteria
    Public SavedToken As String
    Public AppToken As String
    Public MyUserID As Integer
    Public MyName As String
    Public MyRole As Roles
    Public MyStatus As Statuses
    Public DefaultSaveLocation As String
    Public UseProjectSubfolders As Boolean
    Public LastsaveLocation As String
    Public WaitingSpinner As New Waiting
    Public ClickGuard As New Shield
    Private hashed As String

    'New task queue processing
    Private UseNewEngine As Boolean = True
    ''' <summary>
    ''' Two separate queue instances keep uploads apart from the other queued work.
    ''' </summary>
    Private taskQueue As New TaskQueue
    Private uploadQueue As New TaskQueue
    Private UpdateIsAvailable As Boolean
    Private NextCheckForUpdates As Date
    Private ThisUpdateIsCritical As Boolean
    ''' <summary>
    ''' Only the retry timer is created here; the two session timers are Nothing until assigned.
    ''' </summary>
    Private AppRenewRetryTimer As New System.Windows.Forms.Timer
    Private RenewSessionTimer As System.Windows.Forms.Timer
    Private AppRenewSessionTimer As System.Windows.Forms.Timer
    Private ProjectMenuStripProject As Project
    Private MasterProjectList As List(Of Project)
    Friend BS_checker As Integer
    Friend MasterJobListStyle As JobListStyles
    ''' <summary>
    ''' A HashSet ignores duplicate adds, so an ID is recorded once however many times it is added.
    ''' </summary>
    Friend OpeningTabs As New HashSet(Of Integer)
    ''' <summary>
    ''' Queue(Of T) keeps first-in first-out order and does not enforce a capacity by itself.
    ''' </summary>
    Private notificationQueue As New Queue(Of QNote)
    Private Const MaxQueueSize As Integer = 5
    Public tlprDrag As Boolean
    Public tlprCurrentRow As Integer
    Public tlprCurrentPoint As Point
    Public UpdateList As List(Of UpdateData)
    Friend WithEvents BinRefresher As New Button
    Public yesNoMaybe_old As New ImageList
    Dim fileExtensionToImageKey As New Dictionary(Of String, String)
    ''' <summary>
    ''' The concurrent dictionary allows tasks to be added and removed from different threads
    ''' without an outside lock. Each running Task is the key and a string is stored with it.
    ''' </summary>
    Private _ongoingTasks As New ConcurrentDictionary(Of Task, String)
    ''' <summary>
    ''' One source is created with the form. Once it is cancelled it cannot be reset, so its token
    ''' stays cancelled.
    ''' </summary>
    Private _cancellationTokenSource As New System.Threading.CancellationTokenSource

    ''' <summary>
    ''' ReadOnly only stops the field from being reassigned; entries can still be added to or
    ''' removed from the dictionary.
    ''' </summary>
    Private ReadOnly ForbiddenMimeTypes As New Dictionary(Of String, List(Of String))
    Public PhaseIII_Markup_WithSpeakerToken_Debug As String
    Private Const QuaraNo_DefaultRtfLanguageLcid As Integer = 4105
    Private ProgressUI As QuaraNoProgressForm
    ''' <summary>
    ''' Maps each character listed here to a full-width look-alike so text can be used in file names
    ''' and still read the same. Shared means one table serves every Form1 instance.
    ''' </summary>
    Private Shared ReadOnly InvalidCharReplacements As New Dictionary(Of Char, String) From {
            {""""c, ChrW(&HFF02)}, {"/"c, "／"}, {"<"c, "＜"}, {">"c, "＞"}, {":"c, "："},
            {"*"c, "＊"}, {"?"c, "？"}, {"|"c, "｜"}, {"\"c, "＼"}, {"&"c, "＆"}
        }

End Class
End Namespace
