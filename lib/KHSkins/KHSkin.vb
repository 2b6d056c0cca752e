Imports System.Windows.Media.Imaging

''' <summary>
''' The skin every window reads: UI text by key, images, font sizes and colours, and the view the
''' main window shows (which bars and pages are visible). Static fields hold no WPF types, so the
''' text lookup also works where WPF does not load.
''' </summary>
Partial Public NotInheritable Class KHSkin

    Private Shared moStrings As Resources.ResourceSet
    Private Shared msCurrentView As String = "Logon"
    Private Shared msCurrentSkin As String = "KHSkin"
    ' Visibility.Collapsed: nobody is a supervisor until the logon says so.
    Private Shared mnIsSupervisor As Integer = 2

#Region "Text and images"

    ''' <summary>
    ''' The UI text for sKey from this library's string resource, with %01, %02, ... replaced by
    ''' the values in order. A key that has no entry comes back as the key itself.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal sKey As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sKey) Then Return ""
        If moStrings Is Nothing Then
            moStrings = New Resources.ResourceSet(GetType(KHSkin).Assembly.GetManifestResourceStream("KHSkins.Strings.resources"))
        End If
        Dim sText As String = moStrings.GetString(sKey)
        If sText Is Nothing Then Return sKey
        For nCount As Integer = sValues.Length To 1 Step -1
            sText = sText.Replace("%" & Right("00" & nCount.ToString, 2), If(sValues(nCount - 1), ""))
        Next
        Return sText
    End Function

    ''' <summary>
    ''' An image of this library's Images folder; a name without an extension is a .png.
    ''' </summary>
    Public Shared Function GetImageSource(ByVal sName As String) As ImageSource
        If String.IsNullOrEmpty(IO.Path.GetExtension(sName)) Then sName &= ".png"
        Return New BitmapImage(New Uri("pack://application:,,,/KHSkins;component/Images/" & sName, UriKind.Absolute))
    End Function

    Public Shared ReadOnly Property DoNotShowAgain As String
        Get
            Return GetResourceString("DoNotShowAgain")
        End Get
    End Property

    Public Shared ReadOnly Property DoNotShowAgainAndRemember As String
        Get
            Return GetResourceString("DoNotShowAgainAndRemember")
        End Get
    End Property

#End Region

#Region "Skin and view"

    Public Shared ReadOnly Property CurrentSkin As String
        Get
            Return msCurrentSkin
        End Get
    End Property

    Public Shared ReadOnly Property CurrentThemeName As String
        Get
            Return msCurrentSkin
        End Get
    End Property

    ''' <summary>
    ''' The DevExpress theme the skin's controls use.
    ''' </summary>
    Public Shared ReadOnly Property DevExpressTheme As String
        Get
            Return "Office2010Black"
        End Get
    End Property

    ''' <summary>
    ''' The main window's view: "Logon" until the user has logged on, then the name of the section
    ''' shown ("ClientCaseMain", "SearchOpenAll", "Tasks", "TimeCostingMain", "Setup", ...).
    ''' </summary>
    Public Shared Property CurrentView As String
        Get
            Return msCurrentView
        End Get
        Set(ByVal value As String)
            msCurrentView = value
        End Set
    End Property

    Public Shared Sub SetView(ByVal sSkin As String, ByVal sView As String)
        If Not String.IsNullOrEmpty(sSkin) Then msCurrentSkin = sSkin
        CurrentView = sView
    End Sub

    Public Shared ReadOnly Property IsLogonView As Visibility
        Get
            Return ShownWhen(CurrentView = "Logon")
        End Get
    End Property

    ''' <summary>
    ''' Cases, clients and the matter lists that open them.
    ''' </summary>
    Public Shared ReadOnly Property IsClientCaseSuite As Visibility
        Get
            Return ShownWhen(ViewStarts("ClientCase") OrElse ViewStarts("SearchOpen"))
        End Get
    End Property

    Public Shared ReadOnly Property IsTasksMainView As Visibility
        Get
            Return ShownWhen(ViewStarts("Tasks"))
        End Get
    End Property

    ''' <summary>
    ''' Time costing: the day book and time entries of a handler.
    ''' </summary>
    Public Shared ReadOnly Property IsAccountsSuite As Visibility
        Get
            Return ShownWhen(ViewStarts("TimeCosting"))
        End Get
    End Property

    ''' <summary>
    ''' Any view that shows no section's pages (the logon, set-up): the blank page and bars cover the
    ''' centre. The empty view, after logon and before a section is chosen, shows the centre's own
    ''' page (the start screen).
    ''' </summary>
    Public Shared ReadOnly Property IsBlankView As Visibility
        Get
            Return ShownWhen(Not (String.IsNullOrEmpty(CurrentView) OrElse ViewStarts("ClientCase") OrElse ViewStarts("SearchOpen") OrElse ViewStarts("Tasks") OrElse ViewStarts("TimeCosting")))
        End Get
    End Property

    ''' <summary>
    ''' Visible for a supervisor, Collapsed for anyone else; the logon sets it.
    ''' </summary>
    Public Shared Property IsSupervisor As Visibility
        Get
            Return CType(mnIsSupervisor, Visibility)
        End Get
        Set(ByVal value As Visibility)
            mnIsSupervisor = value
        End Set
    End Property

    Private Shared Function ViewStarts(ByVal sSection As String) As Boolean
        Return CurrentView IsNot Nothing AndAlso CurrentView.StartsWith(sSection, StringComparison.Ordinal)
    End Function

    Private Shared Function ShownWhen(ByVal bShown As Boolean) As Visibility
        Return If(bShown, Visibility.Visible, Visibility.Collapsed)
    End Function

    ''' <summary>
    ''' The skin a window asks for in XAML (kh:KHSkin.Theme="...").
    ''' </summary>
    Public Shared Function GetTheme(ByVal element As DependencyObject) As String
        Return CStr(element.GetValue(ThemeHolder.ThemeProperty))
    End Function

    Public Shared Sub SetTheme(ByVal element As DependencyObject, ByVal value As String)
        element.SetValue(ThemeHolder.ThemeProperty, value)
    End Sub

    Private NotInheritable Class ThemeHolder
        Friend Shared ReadOnly ThemeProperty As DependencyProperty = DependencyProperty.RegisterAttached("Theme", GetType(String), GetType(KHSkin), New PropertyMetadata(""))
    End Class

#End Region

#Region "Fonts, sizes, colours and window images"

    Public Shared ReadOnly Property FontFamily As String
        Get
            Return "Segoe UI"
        End Get
    End Property

    Public Shared ReadOnly Property DefaultFontSize As Integer
        Get
            Return 12
        End Get
    End Property

    Public Shared ReadOnly Property MediumFontSize As Integer
        Get
            Return 14
        End Get
    End Property

    Public Shared ReadOnly Property BigFontSize As Integer
        Get
            Return 16
        End Get
    End Property

    Public Shared ReadOnly Property LittleFontSize As Integer
        Get
            Return 11
        End Get
    End Property

    Public Shared ReadOnly Property TinyFontSize As Integer
        Get
            Return 9
        End Get
    End Property

    Public Shared ReadOnly Property HeaderFontSize As Integer
        Get
            Return 18
        End Get
    End Property

    Public Shared ReadOnly Property SubHeaderFontSize As Integer
        Get
            Return 14
        End Get
    End Property

    Public Shared ReadOnly Property DisabledOpacity As Double
        Get
            Return 0.5
        End Get
    End Property

    Public Shared ReadOnly Property GridSplitterEnabledSize As Integer
        Get
            Return 5
        End Get
    End Property

    Public Shared ReadOnly Property GridSplitterDisabledSize As Integer
        Get
            Return 1
        End Get
    End Property

    Public Shared ReadOnly Property bgBodyFill As String
        Get
            Return "#FFFFFFFF"
        End Get
    End Property

    ''' <summary>
    ''' The key of the highlight brush in KHSkin.xaml, for views that look the brush up by name.
    ''' </summary>
    Public Shared ReadOnly Property bgHighlightBrushKey As String
        Get
            Return "bgHighlightBrush"
        End Get
    End Property

    Public Shared ReadOnly Property bgRibbonBarBorderBrush As String
        Get
            Return "#FFB9B9B9"
        End Get
    End Property

    Public Shared ReadOnly Property bgRibbonItemBigButtonImageWidth As Integer
        Get
            Return 32
        End Get
    End Property

    Public Shared ReadOnly Property bgTopLeftHeight As Integer
        Get
            Return 48
        End Get
    End Property

    Public Shared ReadOnly Property bgTopLeftWidth As Integer
        Get
            Return 48
        End Get
    End Property

    Public Shared ReadOnly Property bgFormHeaderCaptionHeight As Integer
        Get
            Return 24
        End Get
    End Property

    Public Shared ReadOnly Property bgFormSubHeaderCaptionHeight As Integer
        Get
            Return 18
        End Get
    End Property

    Public Shared ReadOnly Property bgFormSubHeaderCaptionMargin As String
        Get
            Return "4,0,0,0"
        End Get
    End Property

    Public Shared ReadOnly Property bgTopLeftSource As ImageSource
        Get
            Return GetImageSource("bgTopLeftSource")
        End Get
    End Property

    Public Shared ReadOnly Property bgFormHeaderSource As ImageSource
        Get
            Return GetImageSource("bgFormHeaderSource")
        End Get
    End Property

    Public Shared ReadOnly Property bgMinButtonImage As ImageSource
        Get
            Return GetImageSource("bgMinButtonImage")
        End Get
    End Property

    Public Shared ReadOnly Property bgMaxButtonImage As ImageSource
        Get
            Return GetImageSource("bgMaxButtonImage")
        End Get
    End Property

    Public Shared ReadOnly Property bgRstButtonImage As ImageSource
        Get
            Return GetImageSource("bgRstButtonImage")
        End Get
    End Property

    Public Shared ReadOnly Property bgClsButtonImage As ImageSource
        Get
            Return GetImageSource("bgClsButtonImage")
        End Get
    End Property

#End Region

End Class
