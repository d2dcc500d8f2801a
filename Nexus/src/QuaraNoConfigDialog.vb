' Lets a user choose an audio preprocessing mode, a chunking strategy and a combined language
' profile, then exposes the choices through four properties. Either constructor stores its
' starting values in the backing fields, fills cmbLanguage with six profile labels, selects the
' profile matching the language and mode, and then lets InitializeSelections select the other two
' combos. The selection handlers only refresh description labels. Only btnOK_Click rewrites the
' fields from the combos, and it also sets DialogResult to OK. Cancel closes with the fields
' unchanged, so callers should read the properties after an OK result.
Namespace Nexus
Public Class QuaraNoConfigDialog


    Public Enum AudioPrepModes
        None
        Light
        Enhanced
    End Enum

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _AudioPrepMode = AudioPrepModes.None
        ' These repeat the field initializer defaults, and they must be set before the combos are
        ' selected below, since both selection steps read the fields.
        _ChunkingStrategy = Form1.ChunkingStrategies.MaxQuality
        _PrimaryLanguage = Form1.LanguageIdCodes.English
        _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualConfirmed

        cmbLanguage.Items.Clear()
        cmbLanguage.Items.AddRange({
            "English only",
            "Mostly English",
            "Bilingual — English primary",
            "Bilingual — French primary",
            "Mostly French",
            "French only"
        })
        ' The returned profile value is used as the index. With the defaults, English and
        ' UnilingualConfirmed give EnglishOnly, index 0. Setting it raises
        ' cmbLanguage_SelectedIndexChanged, which fills lblDescLanguage.
        cmbLanguage.SelectedIndex = GetLanguageProfileIndex(_PrimaryLanguage, _LanguageMode)

        InitializeSelections()
    End Sub

    ''' <summary>
    ''' Each value is used directly as a cmbLanguage index, so this order must match the item list
    ''' filled in both constructors.
    ''' </summary>
    Private Enum LanguageProfiles
        ''' <summary>
        ''' EnglishOnly is 0 and FrenchOnly is 5. GetLanguageProfileIndex and ApplyLanguageProfile
        ''' translate between these values and a language-and-mode pair. The pair survives a round
        ''' trip only for English or French with one of the three handled modes.
        ''' </summary>
        EnglishOnly
        MostlyEnglish
        BilingualEnglishPrimary
        BilingualFrenchPrimary
        MostlyFrench
        FrenchOnly
    End Enum
    ''' <summary>
    ''' Follows the same steps as the parameterless constructor but starts from caller-supplied
    ''' values, so the combos open on those values rather than the defaults.
    ''' </summary>
    Public Sub New(ByVal PrepMode As AudioPrepModes, ByVal Chunking As Form1.ChunkingStrategies, ByVal Language As Form1.LanguageIdCodes, ByVal Mode As Form1.QuaraNoLanguageMode)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _AudioPrepMode = PrepMode
        _ChunkingStrategy = Chunking
        _PrimaryLanguage = Language
        _LanguageMode = Mode

        cmbLanguage.Items.Clear()
        cmbLanguage.Items.AddRange({
            "English only",
            "Mostly English",
            "Bilingual — English primary",
            "Bilingual — French primary",
            "Mostly French",
            "French only"
        })

        cmbLanguage.SelectedIndex = GetLanguageProfileIndex(_PrimaryLanguage, _LanguageMode)

        InitializeSelections()
    End Sub


#Region "Properties"
    ''' <summary>
    ''' The four properties are plain wrappers over these fields. Setting one after construction
    ''' does not move any combo, because only the constructors select combos from the fields, and
    ''' btnOK_Click overwrites all four from the combos.
    ''' </summary>
    Private _AudioPrepMode As AudioPrepModes = AudioPrepModes.None
    Public Property AudioPrepMode As AudioPrepModes
        Get
            Return _AudioPrepMode
        End Get
        Set(ByVal value As AudioPrepModes)
            _AudioPrepMode = value
        End Set
    End Property

    Private _ChunkingStrategy As Form1.ChunkingStrategies = Form1.ChunkingStrategies.MaxQuality
    Public Property ChunkingStrategy As Form1.ChunkingStrategies
        Get
            Return _ChunkingStrategy
        End Get
        Set(ByVal value As Form1.ChunkingStrategies)
            _ChunkingStrategy = value
        End Set
    End Property

    Private _PrimaryLanguage As Form1.LanguageIdCodes = Form1.LanguageIdCodes.English

    Public Property PrimaryLanguage As Form1.LanguageIdCodes
        Get
            Return _PrimaryLanguage
        End Get
        Set(value As Form1.LanguageIdCodes)
            _PrimaryLanguage = value
        End Set
    End Property

    Private _LanguageMode As Form1.QuaraNoLanguageMode = Form1.QuaraNoLanguageMode.UnilingualConfirmed

    Public Property LanguageMode As Form1.QuaraNoLanguageMode
        Get
            Return _LanguageMode
        End Get
        Set(value As Form1.QuaraNoLanguageMode)
            _LanguageMode = value
        End Set
    End Property



#End Region

#Region "Initialize Selections"
    ''' <summary>
    ''' Translates the two enum fields into fixed combo indexes 0 to 2, the same order btnOK_Click
    ''' reads back, so the combo items must be listed in this order. A value outside the listed
    ''' cases leaves that combo's selection unchanged. Each assignment raises the matching
    ''' SelectedIndexChanged handler, which sets the description label.
    ''' </summary>
    Private Sub InitializeSelections()
        ' Initialize preprocessing mode
        Select Case _AudioPrepMode
            Case AudioPrepModes.None
                cmbAudioPrep.SelectedIndex = 0
            Case AudioPrepModes.Light
                cmbAudioPrep.SelectedIndex = 1
            Case AudioPrepModes.Enhanced
                cmbAudioPrep.SelectedIndex = 2
        End Select

        ' Initialize chunking strategy
        Select Case _ChunkingStrategy
            Case Form1.ChunkingStrategies.MaxQuality
                cmbTranscriptionMode.SelectedIndex = 0
            Case Form1.ChunkingStrategies.Balanced
                cmbTranscriptionMode.SelectedIndex = 1

            Case Form1.ChunkingStrategies.MaxCoverage
                cmbTranscriptionMode.SelectedIndex = 2

        End Select
    End Sub

#End Region

#Region "Language Profile Helpers"
    ''' <summary>
    ''' French selects the French-side profile, and any other language code selects the English
    ''' side. For example, French with UnilingualDominant gives MostlyFrench, which is 4. An
    ''' unlisted mode falls back to EnglishOnly whatever the language.
    ''' </summary>
    Private Function GetLanguageProfileIndex(language As Form1.LanguageIdCodes,
                                         mode As Form1.QuaraNoLanguageMode) As Integer

        Select Case mode
            Case Form1.QuaraNoLanguageMode.UnilingualConfirmed
                Return If(language = Form1.LanguageIdCodes.French,
                      LanguageProfiles.FrenchOnly,
                      LanguageProfiles.EnglishOnly)

            Case Form1.QuaraNoLanguageMode.UnilingualDominant
                Return If(language = Form1.LanguageIdCodes.French,
                      LanguageProfiles.MostlyFrench,
                      LanguageProfiles.MostlyEnglish)

            Case Form1.QuaraNoLanguageMode.BilingualActive
                Return If(language = Form1.LanguageIdCodes.French,
                      LanguageProfiles.BilingualFrenchPrimary,
                      LanguageProfiles.BilingualEnglishPrimary)

            Case Else
                Return LanguageProfiles.EnglishOnly
        End Select
    End Function


    ''' <summary>
    ''' Reverses GetLanguageProfileIndex by writing both fields from the chosen profile. The list
    ''' offers only English and French, so a dialog opened with another language code comes back as
    ''' English after OK. Index -1 (no selection) or any index above 5 takes Case Else, which gives
    ''' English with UnilingualConfirmed.
    ''' </summary>
    Private Sub ApplyLanguageProfile(index As Integer)
        Select Case index

            Case LanguageProfiles.EnglishOnly
                _PrimaryLanguage = Form1.LanguageIdCodes.English
                _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualConfirmed

            Case LanguageProfiles.MostlyEnglish
                _PrimaryLanguage = Form1.LanguageIdCodes.English
                _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualDominant

            Case LanguageProfiles.BilingualEnglishPrimary
                _PrimaryLanguage = Form1.LanguageIdCodes.English
                _LanguageMode = Form1.QuaraNoLanguageMode.BilingualActive

            Case LanguageProfiles.BilingualFrenchPrimary
                _PrimaryLanguage = Form1.LanguageIdCodes.French
                _LanguageMode = Form1.QuaraNoLanguageMode.BilingualActive

            Case LanguageProfiles.MostlyFrench
                _PrimaryLanguage = Form1.LanguageIdCodes.French
                _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualDominant

            Case LanguageProfiles.FrenchOnly
                _PrimaryLanguage = Form1.LanguageIdCodes.French
                _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualConfirmed
            Case Else
                _PrimaryLanguage = Form1.LanguageIdCodes.English
                _LanguageMode = Form1.QuaraNoLanguageMode.UnilingualConfirmed
        End Select
    End Sub


#End Region

#Region "Event Handlers"
    Private Sub cmbAudioPrep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudioPrep.SelectedIndexChanged
        ' Matches on the displayed item text rather than the index, so these strings must equal
        ' the combo's item text exactly. Text that matches none of them leaves the label as it
        ' was.
        Select Case cmbAudioPrep.SelectedItem.ToString()
            Case "Off"
                lblDescAudioPreprocessing.Text = "Uses original audio without enhancement."
            Case "Light"
                lblDescAudioPreprocessing.Text = "Light processing to improve speech clarity for most recordings."
            Case "Enhanced"
                lblDescAudioPreprocessing.Text = "Stronger processing to recover quiet or difficult audio. May reduce clarity slightly."
        End Select
    End Sub

    Private Sub cmbTranscriptionMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTranscriptionMode.SelectedIndexChanged
        Select Case cmbTranscriptionMode.SelectedItem.ToString()
            Case "Quality First"
                lblDescChunking.Text = "Produces cleaner text but may miss difficult or quiet sections."
            Case "Balanced"
                lblDescChunking.Text = "Maintains good accuracy while minimizing missed content."
            Case "Maximum Coverage"
                lblDescChunking.Text = "Prioritizes capturing all speech, even if some sections are less accurate."
        End Select
    End Sub

    Private Sub cmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLanguage.SelectedIndexChanged
        ' Skips the update when nothing is selected, as after Items.Clear, so a SelectedIndex of
        ' -1 never reaches the Select Case.
        If cmbLanguage.SelectedItem Is Nothing Then Exit Sub
        Select Case cmbLanguage.SelectedIndex
            Case LanguageProfiles.EnglishOnly
                lblDescLanguage.Text = "Treats the transcript as English throughout."
            Case LanguageProfiles.MostlyEnglish
                lblDescLanguage.Text = "English is primary, with occasional French content expected."
            Case LanguageProfiles.BilingualEnglishPrimary
                lblDescLanguage.Text = "Both languages are active; English is used as the primary language."
            Case LanguageProfiles.BilingualFrenchPrimary
                lblDescLanguage.Text = "Both languages are active; French is used as the primary language."
            Case LanguageProfiles.MostlyFrench
                lblDescLanguage.Text = "French is primary, with occasional English content expected."
            Case LanguageProfiles.FrenchOnly
                lblDescLanguage.Text = "Treats the transcript as French throughout."
        End Select
    End Sub


    ''' <summary>
    ''' Reads the combos back using the inverse of the mapping in InitializeSelections. An
    ''' unexpected index, such as -1 when nothing is selected, falls back to None for preprocessing
    ''' and to Balanced for chunking.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Save preprocessing mode
        Select Case cmbAudioPrep.SelectedIndex
            Case 0
                _AudioPrepMode = AudioPrepModes.None
            Case 1
                _AudioPrepMode = AudioPrepModes.Light
            Case 2
                _AudioPrepMode = AudioPrepModes.Enhanced
            Case Else
                _AudioPrepMode = AudioPrepModes.None
        End Select

        ' Save chunking strategy
        Select Case cmbTranscriptionMode.SelectedIndex
            Case 0
                _ChunkingStrategy = Form1.ChunkingStrategies.MaxQuality
            Case 1
                _ChunkingStrategy = Form1.ChunkingStrategies.Balanced
            Case 2
                _ChunkingStrategy = Form1.ChunkingStrategies.MaxCoverage
            ' Falls back to Balanced, not MaxQuality, which is the default used when the dialog is
            ' built without arguments.
            Case Else
                _ChunkingStrategy = Form1.ChunkingStrategies.Balanced
        End Select

        ' Writes both _PrimaryLanguage and _LanguageMode from the single language combo.
        ApplyLanguageProfile(cmbLanguage.SelectedIndex)

        ' DialogResult is set before Close so that a caller using ShowDialog sees OK. The Cancel
        ' handler sets Cancel the same way.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

#End Region


End Class
End Namespace
