' Paints a Windows Forms control tree in a light, dark or system-colour scheme chosen by
' CurrentTheme. ApplyTheme walks the tree through ApplyThemeInternal, which hands each control to
' ApplyThemeToControl. That method picks colours by control type and asks BackColor and ForeColor
' for a semantic role. Those two functions route the role to the System, Light or Dark palette
' functions based on CurrentTheme, so CurrentTheme must be set before ApplyTheme is called.
' Changing CurrentTheme alone repaints nothing.
Namespace Nexus
Module AppTheme

    Public Enum ThemeMode
        System
        Light
        Dark
    End Enum


    ''' <summary>
    ''' Module-wide re-entry guard: any ApplyTheme call made while a pass is running returns at once
    ''' without painting.
    ''' </summary>
    Private _isApplyingTheme As Boolean = False
    Public Property CurrentTheme As ThemeMode = ThemeMode.System

    Private ReadOnly Dark_Window As Color = Color.FromArgb(30, 30, 30)
    Private ReadOnly Dark_Panel As Color = Color.FromArgb(37, 37, 38)
    Private ReadOnly Dark_Input As Color = Color.FromArgb(45, 45, 48)
    Private ReadOnly Dark_Header As Color = Color.FromArgb(62, 62, 64)    'Slightly lighter than normal
    Private ReadOnly Dark_Text As Color = Color.Gainsboro
    Private ReadOnly Dark_Muted As Color = Color.Gray
    Private ReadOnly Dark_Error As Color = Color.IndianRed

    Public Enum ThemeRole
        Window
        Panel
        Text
        MutedText
        InputBackground
        Accent
        GridBackground
        GridHeader
        ErrorText
    End Enum

    Public Sub ApplyTheme(root As Control)
        If root Is Nothing Then Exit Sub
        If _isApplyingTheme = True Then Exit Sub    'To prevent loops from being created.
        _isApplyingTheme = True
        root.SuspendLayout()
        ' The Finally block resumes layout and clears the guard even if a control throws;
        ' otherwise every later ApplyTheme call would exit silently.
        Try
            ApplyThemeInternal(root)
        Finally
            root.ResumeLayout(True)
            _isApplyingTheme = False
        End Try
    End Sub


    ''' <summary>
    ''' Example: GridHeader returns Dark_Header (62, 62, 64) under Dark, and SystemColors.Control
    ''' under System or Light.
    ''' </summary>
    Public Function BackColor(role As ThemeRole) As Color
        Select Case CurrentTheme
            Case ThemeMode.System : Return SystemBack(role)
            Case ThemeMode.Dark : Return DarkBack(role)
            Case Else : Return LightBack(role)
        End Select
    End Function

    Public Function ForeColor(role As ThemeRole) As Color
        Select Case CurrentTheme
            Case ThemeMode.System : Return SystemFore(role)
            Case ThemeMode.Dark : Return DarkFore(role)
            Case Else : Return LightFore(role)
        End Select
    End Function

    ''' <summary>
    ''' Pre-order walk. The Exit Sub calls in ApplyThemeToControl leave only that method, so
    ''' children of every control, including grids, are still visited.
    ''' </summary>
    Private Sub ApplyThemeInternal(ctrl As Control)
        'Apply to current control based on type
        ApplyThemeToControl(ctrl)

        'Recurse down the tree
        For Each child As Control In ctrl.Controls
            ApplyThemeInternal(child)
        Next
    End Sub

    Private Sub ApplyGridTheme(dgv As DataGridView)
        ' Without this, the grid's visual styles would draw the headers and ignore the header cell
        ' style colours set below.
        dgv.EnableHeadersVisualStyles = False

        dgv.BackgroundColor = BackColor(ThemeRole.GridBackground)

        dgv.DefaultCellStyle.BackColor = BackColor(ThemeRole.InputBackground)
        dgv.DefaultCellStyle.ForeColor = ForeColor(ThemeRole.Text)

        dgv.ColumnHeadersDefaultCellStyle.BackColor = BackColor(ThemeRole.GridHeader)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = ForeColor(ThemeRole.Text)

        dgv.RowHeadersDefaultCellStyle.BackColor = BackColor(ThemeRole.GridHeader)
        dgv.RowHeadersDefaultCellStyle.ForeColor = ForeColor(ThemeRole.Text)
    End Sub

    ''' <summary>
    ''' Select Case True takes the first TypeOf that matches, so a subclass of TextBox is treated as
    ''' a TextBox. Labels get only a ForeColor, and their BackColor is left untouched. Every other
    ''' control, the root form included, gets the Panel background.
    ''' </summary>
    Private Sub ApplyThemeToControl(ctrl As Control)

        'Special Input Fields
        Select Case True
            Case TypeOf ctrl Is TextBox
                ctrl.BackColor = BackColor(ThemeRole.InputBackground)
                ctrl.ForeColor = ForeColor(ThemeRole.Text)
                Exit Sub

            Case TypeOf ctrl Is DataGridView
                ApplyGridTheme(CType(ctrl, DataGridView))
                Exit Sub

            Case TypeOf ctrl Is Label
                ctrl.ForeColor = ForeColor(ThemeRole.Text)
                Exit Sub

            Case Else
                'Generic Control
                ctrl.BackColor = BackColor(ThemeRole.Panel)
                ctrl.ForeColor = ForeColor(ThemeRole.Text)
                Exit Sub

        End Select

    End Sub

    'System Theme
    Private Function SystemBack(role As ThemeRole) As Color
        ' Panel and Accent fall through to SystemColors.Control.
        Select Case role
            Case ThemeRole.Window : Return SystemColors.Window
            Case ThemeRole.InputBackground : Return SystemColors.Window
            Case ThemeRole.GridBackground : Return SystemColors.Window
            Case ThemeRole.GridHeader : Return SystemColors.Control
            Case Else : Return SystemColors.Control
        End Select
    End Function
    Private Function SystemFore(role As ThemeRole) As Color
        Select Case role
            Case ThemeRole.MutedText : Return SystemColors.GrayText
            ' Error text stays a fixed DarkRed rather than a system colour.
            Case ThemeRole.ErrorText : Return Color.DarkRed
            Case Else : Return SystemColors.ControlText
        End Select
    End Function


    'Light Theme - Since currently same as System, will refer to it for now.
    Private Function LightBack(role As ThemeRole) As Color
        ' Light and System therefore give identical colours for every role.
        Return SystemBack(role)
    End Function

    Private Function LightFore(role As ThemeRole) As Color
        Return SystemFore(role)
    End Function


    'Dark Theme
    Private Function DarkBack(role As ThemeRole) As Color
        ' Text, MutedText, ErrorText and Accent fall through to Dark_Panel.
        Select Case role
            Case ThemeRole.Window : Return Dark_Window
            Case ThemeRole.Panel : Return Dark_Panel
            Case ThemeRole.InputBackground : Return Dark_Input
            Case ThemeRole.GridBackground : Return Dark_Panel
            Case ThemeRole.GridHeader : Return Dark_Header
            Case Else : Return Dark_Panel
        End Select
    End Function

    Private Function DarkFore(role As ThemeRole) As Color
        Select Case role
            Case ThemeRole.MutedText : Return Dark_Muted
            Case ThemeRole.ErrorText : Return Dark_Error
            Case Else : Return Dark_Text
        End Select
    End Function

End Module
End Namespace
