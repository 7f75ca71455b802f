'Settings of the program, in the form that the settings designer generates from My\Settings.settings.
'Every setting is user-scoped; SkipUpdateVersion is the version that UpdateChecker was told to skip.

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property SettingIsNew() As Boolean
            Get
                Return CType(Me("SettingIsNew"), Boolean)
            End Get
            Set
                Me("SettingIsNew") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property RecentFiles() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("RecentFiles"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("RecentFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property ComparePaths() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("ComparePaths"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("ComparePaths") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property CompareTypes() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("CompareTypes"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("CompareTypes") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastComparePath() As String
            Get
                Return CType(Me("LastComparePath"), String)
            End Get
            Set
                Me("LastComparePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property ShowReportDataWarnings() As Boolean
            Get
                Return CType(Me("ShowReportDataWarnings"), Boolean)
            End Get
            Set
                Me("ShowReportDataWarnings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>
        Public Property cbDrawEditorPosition() As Global.System.Drawing.Point
            Get
                Return CType(Me("cbDrawEditorPosition"), Global.System.Drawing.Point)
            End Get
            Set
                Me("cbDrawEditorPosition") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>
        Public Property cbDrawEditorSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("cbDrawEditorSize"), Global.System.Drawing.Size)
            End Get
            Set
                Me("cbDrawEditorSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property cbDrawEditorMaximized() As Boolean
            Get
                Return CType(Me("cbDrawEditorMaximized"), Boolean)
            End Get
            Set
                Me("cbDrawEditorMaximized") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property cbDrawEditorLastOpenPath() As String
            Get
                Return CType(Me("cbDrawEditorLastOpenPath"), String)
            End Get
            Set
                Me("cbDrawEditorLastOpenPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property cbDrawEditorLastSavePath() As String
            Get
                Return CType(Me("cbDrawEditorLastSavePath"), String)
            End Get
            Set
                Me("cbDrawEditorLastSavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property cbDrawLastSeqPaneHeight() As Double
            Get
                Return CType(Me("cbDrawLastSeqPaneHeight"), Double)
            End Get
            Set
                Me("cbDrawLastSeqPaneHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PrimaryPricePath() As String
            Get
                Return CType(Me("PrimaryPricePath"), String)
            End Get
            Set
                Me("PrimaryPricePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SecondaryPricePath() As String
            Get
                Return CType(Me("SecondaryPricePath"), String)
            End Get
            Set
                Me("SecondaryPricePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property TempPricePath() As String
            Get
                Return CType(Me("TempPricePath"), String)
            End Get
            Set
                Me("TempPricePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastPriceSavePath() As String
            Get
                Return CType(Me("LastPriceSavePath"), String)
            End Get
            Set
                Me("LastPriceSavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastOpenPath() As String
            Get
                Return CType(Me("LastOpenPath"), String)
            End Get
            Set
                Me("LastOpenPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastSavePath() As String
            Get
                Return CType(Me("LastSavePath"), String)
            End Get
            Set
                Me("LastSavePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LastPriceListSel() As Integer
            Get
                Return CType(Me("LastPriceListSel"), Integer)
            End Get
            Set
                Me("LastPriceListSel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ElnAssignPrices() As Boolean
            Get
                Return CType(Me("ElnAssignPrices"), Boolean)
            End Get
            Set
                Me("ElnAssignPrices") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseToken() As String
            Get
                Return CType(Me("LicenseToken"), String)
            End Get
            Set
                Me("LicenseToken") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SkipUpdateVersion() As String
            Get
                Return CType(Me("SkipUpdateVersion"), String)
            End Get
            Set
                Me("SkipUpdateVersion") = value
            End Set
        End Property
    End Class
End Namespace
