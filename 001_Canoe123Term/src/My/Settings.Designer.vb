Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                ' Mono saves a string setting that still holds its default as empty; set again, it is saved.
                For Each Value As Global.System.Configuration.SettingsPropertyValue In My.Settings.PropertyValues
                    Value.PropertyValue = Value.PropertyValue
                Next
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property Canoe123Main() As String
            Get
                Return CType(Me("Canoe123Main"), String)
            End Get
            Set(ByVal value As String)
                Me("Canoe123Main") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property SpecificConnection() As Boolean
            Get
                Return CType(Me("SpecificConnection"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("SpecificConnection") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0, 0")> _
        Public Property FormLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("FormLocation"), Global.System.Drawing.Point)
            End Get
            Set(ByVal value As Global.System.Drawing.Point)
                Me("FormLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("800, 400")> _
        Public Property FormSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("FormSize"), Global.System.Drawing.Size)
            End Get
            Set(ByVal value As Global.System.Drawing.Size)
                Me("FormSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("(default)")> _
        Public Property LocalAdapter() As String
            Get
                Return CType(Me("LocalAdapter"), String)
            End Get
            Set(ByVal value As String)
                Me("LocalAdapter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("166")> _
        Public Property SplitterPosition() As Integer
            Get
                Return CType(Me("SplitterPosition"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("SplitterPosition") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Normal")> _
        Public Property sWindowState() As Global.System.Windows.Forms.FormWindowState
            Get
                Return CType(Me("sWindowState"), Global.System.Windows.Forms.FormWindowState)
            End Get
            Set(ByVal value As Global.System.Windows.Forms.FormWindowState)
                Me("sWindowState") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Main")> _
        Public Property SystemMode() As String
            Get
                Return CType(Me("SystemMode"), String)
            End Get
            Set(ByVal value As String)
                Me("SystemMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property Canoe123Backup() As String
            Get
                Return CType(Me("Canoe123Backup"), String)
            End Get
            Set(ByVal value As String)
                Me("Canoe123Backup") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property AllowPenaltiesOnCourse() As Boolean
            Get
                Return CType(Me("AllowPenaltiesOnCourse"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowPenaltiesOnCourse") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AllowTimingControls() As Boolean
            Get
                Return CType(Me("AllowTimingControls"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowTimingControls") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AllowPenaltyControl() As Boolean
            Get
                Return CType(Me("AllowPenaltyControl"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowPenaltyControl") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AllowPenaltyEditing() As Boolean
            Get
                Return CType(Me("AllowPenaltyEditing"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowPenaltyEditing") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AllowImpulseHistory() As Boolean
            Get
                Return CType(Me("AllowImpulseHistory"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AllowImpulseHistory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0;3;6;9;12;15;18;")> _
        Public Property SectorMarkers() As String
            Get
                Return CType(Me("SectorMarkers"), String)
            End Get
            Set(ByVal value As String)
                Me("SectorMarkers") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("255.255.255.255")> _
        Public Property BroadcastAddress() As String
            Get
                Return CType(Me("BroadcastAddress"), String)
            End Get
            Set(ByVal value As String)
                Me("BroadcastAddress") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Canoe123Term.My.MySettings
            Get
                Return Global.Canoe123Term.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
