' Holds the font sizes, control sizes, images and captions that windows use for layout. Each value
' comes from the shared KHSkins.KHSkin defaults on its first read and is then cached in a private
' field. Numeric sizes are scaled by SizeFactor, a percentage kept within 70 to 120, and rounded
' to whole units. A zero, empty string or Nothing in a field means not yet filled, so the next
' read fetches or recomputes it, and ResetValues returns the numeric fields to that state whenever
' the factor changes. Text box heights are built on the already scaled font sizes, not on the
' factor directly. The shared SetSizeFromAppSkin finds an instance stored in the application
' resources under the key MyAppSkin and uses its factor to size a window, clamped to the screen
' that holds it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Drawing

Public Class AppSkin

    ''' <summary>
    ''' Cache for the scaled default font size. Like every numeric cache here, 0 means not yet
    ''' computed, so passing 0 to a setter does not fix a value but makes the next read recompute
    ''' it.
    ''' </summary>
    Private mnDefaultFontSize As Integer = 0
    Private mnDefaultTextBoxHeight As Integer = 0
    Private mnDefaultTextBoxBigHeight As Integer = 0
    Private mnDefaultTextBoxShortHeight As Integer = 0
    Private mnDefaultTextBoxDoubleHeight As Integer = 0
    Private mnDefaultButtonWidth60 As Integer = 0
    Private mnDefaultButtonWidth65 As Integer = 0
    Private mnDefaultButtonWidth70 As Integer = 0
    Private mnDefaultButtonWidth80 As Integer = 0
    Private mnDefaultButtonWidth90 As Integer = 0
    Private mnDefaultButtonWidth100 As Integer = 0
    Private mnDefaultButtonWidth110 As Integer = 0
    Private mnDefaultButtonWidth150 As Integer = 0
    Private mnDefaultButtonWidth200 As Integer = 0
    Private mnDefaultButtonWidth250 As Integer = 0
    Private mnDefaultButtonWidth300 As Integer = 0
    Private mnMediumFontSize As Integer = 0
    Private mnBigFontSize As Integer = 0
    Private mnLittleFontSize As Integer = 0
    Private mnTinyFontSize As Integer = 0
    Private mnHeaderFontSize As Integer = 0
    Private mnSmallHeaderFontSize As Integer = 0
    Private mnSubHeaderFontSize As Integer = 0
    Private mnSubSubHeaderFontSize As Integer = 0
    Private msFontFamily As String = ""

    ''' <summary>
    ''' String caches treat Nothing and empty alike as unset. ResetValues leaves them alone, so once
    ''' they are read they keep the skin value across factor changes.
    ''' </summary>
    Private msbgBodyFill As String = ""
    Private mnbgTopLeftHeight As Integer = 0
    Private mnbgTopLeftWidth As Integer = 0
    ''' <summary>
    ''' Image caches use Nothing as unset, so assigning Nothing through a setter brings back the
    ''' KHSkin image on the next read.
    ''' </summary>
    Private mobgTopLeftSource As ImageSource = Nothing
    Private mobgFormHeaderSource As ImageSource = Nothing
    Private mnbgFormHeaderCaptionHeight As Integer = 0
    Private mnbgFormSubHeaderCaptionHeight As Integer = 0
    Private msbgFormSubHeaderCaptionMargin As String = ""
    Private mobgMinButtonImage As ImageSource = Nothing
    Private mobgMaxButtonImage As ImageSource = Nothing
    Private mobgRstButtonImage As ImageSource = Nothing
    Private mobgClsButtonImage As ImageSource = Nothing
    Private msDoNotShowAgain As String = ""
    Private msDoNotShowAgainAndRemember As String = ""
    ''' <summary>
    ''' Has no initializer, so it stays 0 until SizeFactor is first read or set. That 0 is what
    ''' makes the getter install the default of 100.
    ''' </summary>
    Private mnSizeFactor As Integer


    ''' <summary>
    ''' Scales the KHSkin base font by the factor and rounds halves away from zero. A base of 13
    ''' gives 14 at factor 110 (14.3) and 12 at factor 90 (11.7). A value set here lasts until
    ''' ResetValues runs, and ResetValues runs on every SizeFactor assignment.
    ''' </summary>
    Public Property DefaultFontSize As Integer
        Get
            If mnDefaultFontSize <> 0 Then Return mnDefaultFontSize
            ' SizeFactor is read before the cache is written because its first read calls
            ' ResetValues. Reading it afterwards would wipe the value just computed.
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultFontSize = KHSkins.KHSkin.DefaultFontSize
            mnDefaultFontSize = Math.Round(mnDefaultFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnDefaultFontSize
        End Get
        Set(value As Integer)
            mnDefaultFontSize = value
        End Set
    End Property

    ''' <summary>
    ''' Twice the scaled default font minus 1, so font 13 gives 25. The factor is already inside
    ''' DefaultFontSize and is not applied a second time.
    ''' </summary>
    Public Property DefaultTextBoxHeight As Integer
        Get
            If mnDefaultTextBoxHeight <> 0 Then Return mnDefaultTextBoxHeight
            ' Reading SizeFactor here puts the factor in place, with its one-time ResetValues
            ' done, before the font size this height depends on is read.
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultTextBoxHeight = DefaultFontSize
            mnDefaultTextBoxHeight = 2 * mnDefaultTextBoxHeight - 1
            Return mnDefaultTextBoxHeight
        End Get
        Set(value As Integer)
            mnDefaultTextBoxHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as DefaultTextBoxHeight but based on BigFontSize. ResetValues clears this cache.
    ''' </summary>
    Public Property DefaultTextBoxBigHeight As Integer
        Get
            If mnDefaultTextBoxBigHeight <> 0 Then Return mnDefaultTextBoxBigHeight
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultTextBoxBigHeight = BigFontSize
            mnDefaultTextBoxBigHeight = 2 * mnDefaultTextBoxBigHeight - 1
            Return mnDefaultTextBoxBigHeight
        End Get
        Set(value As Integer)
            mnDefaultTextBoxBigHeight = value
        End Set
    End Property

    ''' <summary>
    ''' 2 * DefaultFontSize + 8, so font 13 gives 34. ResetValues clears this cache.
    ''' </summary>
    Public Property DefaultTextBoxDoubleHeight As Integer
        Get
            If mnDefaultTextBoxDoubleHeight <> 0 Then Return mnDefaultTextBoxDoubleHeight
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultTextBoxDoubleHeight = DefaultFontSize
            mnDefaultTextBoxDoubleHeight = 2 * mnDefaultTextBoxDoubleHeight + 8
            Return mnDefaultTextBoxDoubleHeight
        End Get
        Set(value As Integer)
            mnDefaultTextBoxDoubleHeight = value
        End Set
    End Property

    ''' <summary>
    ''' 2 * DefaultFontSize - 2, so font 13 gives 24. ResetValues clears this cache.
    ''' </summary>
    Public Property DefaultTextBoxShortHeight As Integer
        Get
            If mnDefaultTextBoxShortHeight <> 0 Then Return mnDefaultTextBoxShortHeight
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultTextBoxShortHeight = DefaultFontSize
            mnDefaultTextBoxShortHeight = 2 * mnDefaultTextBoxShortHeight - 2
            Return mnDefaultTextBoxShortHeight
        End Get
        Set(value As Integer)
            mnDefaultTextBoxShortHeight = value
        End Set
    End Property

    ''' <summary>
    ''' The button widths use Math.Round without a MidpointRounding argument, which rounds halves to
    ''' even, unlike the font sizes. For example, 65 at factor 90 gives 58.5, so 58 (not 59).
    ''' ResetValues clears all of the button width caches.
    ''' </summary>
    Public Property DefaultButtonWidth60 As Integer
        Get
            If mnDefaultButtonWidth60 <> 0 Then Return mnDefaultButtonWidth60
            Dim nSizeFactor As Integer = SizeFactor
            ' The / operator divides as Double, so 60 * 90 / 100 gives exactly 54. Only fractional
            ' results reach the rounding, such as 65 * 110 / 100 = 71.5, which becomes 72.
            mnDefaultButtonWidth60 = Math.Round(60 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth60
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth60 = value
        End Set
    End Property

    Public Property DefaultButtonWidth65 As Integer
        Get
            If mnDefaultButtonWidth65 <> 0 Then Return mnDefaultButtonWidth65
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth65 = Math.Round(65 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth65
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth65 = value
        End Set
    End Property

    Public Property DefaultButtonWidth70 As Integer
        Get
            If mnDefaultButtonWidth70 <> 0 Then Return mnDefaultButtonWidth70
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth70 = Math.Round(70 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth70
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth70 = value
        End Set
    End Property

    Public Property DefaultButtonWidth80 As Integer
        Get
            If mnDefaultButtonWidth80 <> 0 Then Return mnDefaultButtonWidth80
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth80 = Math.Round(80 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth80
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth80 = value
        End Set
    End Property

    Public Property DefaultButtonWidth90 As Integer
        Get
            If mnDefaultButtonWidth90 <> 0 Then Return mnDefaultButtonWidth90
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth90 = Math.Round(90 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth90
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth90 = value
        End Set
    End Property

    Public Property DefaultButtonWidth100 As Integer
        Get
            If mnDefaultButtonWidth100 <> 0 Then Return mnDefaultButtonWidth100
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth100 = Math.Round(100 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth100
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth100 = value
        End Set
    End Property

    Public Property DefaultButtonWidth110 As Integer
        Get
            If mnDefaultButtonWidth110 <> 0 Then Return mnDefaultButtonWidth110
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth110 = Math.Round(110 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth110
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth110 = value
        End Set
    End Property

    Public Property DefaultButtonWidth150 As Integer
        Get
            If mnDefaultButtonWidth150 <> 0 Then Return mnDefaultButtonWidth150
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth150 = Math.Round(150 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth150
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth150 = value
        End Set
    End Property

    Public Property DefaultButtonWidth200 As Integer
        Get
            If mnDefaultButtonWidth200 <> 0 Then Return mnDefaultButtonWidth200
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth200 = Math.Round(200 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth200
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth200 = value
        End Set
    End Property

    Public Property DefaultButtonWidth250 As Integer
        Get
            If mnDefaultButtonWidth250 <> 0 Then Return mnDefaultButtonWidth250
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth250 = Math.Round(250 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth250
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth250 = value
        End Set
    End Property

    ''' <summary>
    ''' The widest fixed width: 360 at the 120 cap and 210 at the 70 floor.
    ''' </summary>
    Public Property DefaultButtonWidth300 As Integer
        Get
            If mnDefaultButtonWidth300 <> 0 Then Return mnDefaultButtonWidth300
            Dim nSizeFactor As Integer = SizeFactor
            mnDefaultButtonWidth300 = Math.Round(300 * SizeFactor / 100, 0)
            Return mnDefaultButtonWidth300
        End Get
        Set(value As Integer)
            mnDefaultButtonWidth300 = value
        End Set
    End Property

    ''' <summary>
    ''' Same scaling as DefaultFontSize, applied to the KHSkin medium base. A base of 15 at factor
    ''' 90 gives 13.5, which rounds up to 14.
    ''' </summary>
    Public Property MediumFontSize As Integer
        Get
            If mnMediumFontSize <> 0 Then Return mnMediumFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnMediumFontSize = KHSkins.KHSkin.MediumFontSize
            mnMediumFontSize = Math.Round(mnMediumFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnMediumFontSize
        End Get
        Set(value As Integer)
            mnMediumFontSize = value
        End Set
    End Property

    ''' <summary>
    ''' DefaultTextBoxBigHeight builds on this value. A value set here therefore also changes that
    ''' height if the height has not been cached yet.
    ''' </summary>
    Public Property BigFontSize As Integer
        Get
            If mnBigFontSize <> 0 Then Return mnBigFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnBigFontSize = KHSkins.KHSkin.BigFontSize
            mnBigFontSize = Math.Round(mnBigFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnBigFontSize
        End Get
        Set(value As Integer)
            mnBigFontSize = value
        End Set
    End Property

    Public Property LittleFontSize As Integer
        Get
            If mnLittleFontSize <> 0 Then Return mnLittleFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnLittleFontSize = KHSkins.KHSkin.LittleFontSize
            mnLittleFontSize = Math.Round(mnLittleFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnLittleFontSize
        End Get
        Set(value As Integer)
            mnLittleFontSize = value
        End Set
    End Property

    Public Property TinyFontSize As Integer
        Get
            If mnTinyFontSize <> 0 Then Return mnTinyFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnTinyFontSize = KHSkins.KHSkin.TinyFontSize
            mnTinyFontSize = Math.Round(mnTinyFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnTinyFontSize
        End Get
        Set(value As Integer)
            mnTinyFontSize = value
        End Set
    End Property

    Public Property HeaderFontSize As Integer
        Get
            If mnHeaderFontSize <> 0 Then Return mnHeaderFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnHeaderFontSize = KHSkins.KHSkin.HeaderFontSize
            mnHeaderFontSize = Math.Round(mnHeaderFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnHeaderFontSize
        End Get
        Set(value As Integer)
            mnHeaderFontSize = value
        End Set
    End Property

    Public Property SubHeaderFontSize As Integer
        Get
            If mnSubHeaderFontSize <> 0 Then Return mnSubHeaderFontSize
            Dim nSizeFactor As Integer = SizeFactor
            mnSubHeaderFontSize = KHSkins.KHSkin.SubHeaderFontSize
            mnSubHeaderFontSize = Math.Round(mnSubHeaderFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnSubHeaderFontSize
        End Get
        Set(value As Integer)
            mnSubHeaderFontSize = value
        End Set
    End Property

    Public Property SmallHeaderFontSize As Integer
        Get
            If mnSmallHeaderFontSize <> 0 Then Return mnSmallHeaderFontSize
            Dim nSizeFactor As Integer = SizeFactor
            ' Starts from the KHSkin header base, not from the HeaderFontSize property, so a value
            ' set on HeaderFontSize does not carry over here.
            mnSmallHeaderFontSize = KHSkins.KHSkin.HeaderFontSize
            ' 10 / 13 is Double division. A header size of 26 at factor 100 gives 20.
            mnSmallHeaderFontSize = Math.Round(mnSmallHeaderFontSize * (10 / 13) * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnSmallHeaderFontSize
        End Get
        Set(value As Integer)
            mnSmallHeaderFontSize = value
        End Set
    End Property

    Public Property SubSubHeaderFontSize As Integer
        Get
            If mnSubSubHeaderFontSize <> 0 Then Return mnSubSubHeaderFontSize
            Dim nSizeFactor As Integer = SizeFactor
            ' Rounds twice, once after taking 90 percent and again after scaling, which can differ
            ' from a single rounding. A base of 15 gives 13.5, rounded to 14, then 12.6 at factor
            ' 90, rounded to 13, whereas 15 * 0.9 * 0.9 = 12.15 would give 12.
            mnSubSubHeaderFontSize = Math.Round(KHSkins.KHSkin.SubHeaderFontSize * 0.9, 0, MidpointRounding.AwayFromZero)
            mnSubSubHeaderFontSize = Math.Round(mnSubSubHeaderFontSize * nSizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            Return mnSubSubHeaderFontSize
        End Get
        Set(value As Integer)
            mnSubSubHeaderFontSize = value
        End Set
    End Property

    Public Property FontFamily As String
        Get
            ' While KHSkin.FontFamily returns an empty string, the cache stays empty, so every
            ' read asks KHSkin again.
            If Not String.IsNullOrEmpty(msFontFamily) Then Return msFontFamily
            msFontFamily = KHSkins.KHSkin.FontFamily
            Return msFontFamily
        End Get
        Set(value As String)
            msFontFamily = value
        End Set
    End Property

    Public Property bgBodyFill As String
        Get
            If Not String.IsNullOrEmpty(msbgBodyFill) Then Return msbgBodyFill
            msbgBodyFill = KHSkins.KHSkin.bgBodyFill
            Return msbgBodyFill
        End Get
        Set(value As String)
            msbgBodyFill = value
        End Set
    End Property

    Public Property bgTopLeftHeight As Integer
        Get
            ' Taken from the skin without scaling. ResetValues still clears it, so a value set
            ' here is replaced by the skin value after the factor changes.
            If mnbgTopLeftHeight <> 0 Then Return mnbgTopLeftHeight
            mnbgTopLeftHeight = KHSkins.KHSkin.bgTopLeftHeight
            Return mnbgTopLeftHeight
        End Get
        Set(value As Integer)
            mnbgTopLeftHeight = value
        End Set
    End Property

    Public Property bgTopLeftWidth As Integer
        Get
            If mnbgTopLeftWidth <> 0 Then Return mnbgTopLeftWidth
            mnbgTopLeftWidth = KHSkins.KHSkin.bgTopLeftWidth
            Return mnbgTopLeftWidth
        End Get
        Set(value As Integer)
            mnbgTopLeftWidth = value
        End Set
    End Property

    Public Property bgTopLeftSource As ImageSource
        Get
            If mobgTopLeftSource IsNot Nothing Then Return mobgTopLeftSource
            mobgTopLeftSource = KHSkins.KHSkin.bgTopLeftSource
            Return mobgTopLeftSource
        End Get
        Set(value As ImageSource)
            mobgTopLeftSource = value
        End Set
    End Property

    Public Property bgFormHeaderSource As ImageSource
        Get
            If mobgFormHeaderSource IsNot Nothing Then Return mobgFormHeaderSource
            mobgFormHeaderSource = KHSkins.KHSkin.bgFormHeaderSource
            Return mobgFormHeaderSource
        End Get
        Set(value As ImageSource)
            mobgFormHeaderSource = value
        End Set
    End Property

    Public Property bgFormHeaderCaptionHeight As Integer
        Get
            If mnbgFormHeaderCaptionHeight <> 0 Then Return mnbgFormHeaderCaptionHeight
            mnbgFormHeaderCaptionHeight = KHSkins.KHSkin.bgFormHeaderCaptionHeight
            Return mnbgFormHeaderCaptionHeight
        End Get
        Set(value As Integer)
            mnbgFormHeaderCaptionHeight = value
        End Set
    End Property

    Public Property bgFormSubHeaderCaptionHeight As Integer
        Get
            If mnbgFormSubHeaderCaptionHeight <> 0 Then Return mnbgFormSubHeaderCaptionHeight
            mnbgFormSubHeaderCaptionHeight = KHSkins.KHSkin.bgFormSubHeaderCaptionHeight
            Return mnbgFormSubHeaderCaptionHeight
        End Get
        Set(value As Integer)
            mnbgFormSubHeaderCaptionHeight = value
        End Set
    End Property

    Public Property bgFormSubHeaderCaptionMargin As String
        Get
            ' The margin is kept as text and is not parsed in this class. An empty string counts
            ' as unset, as with the other strings.
            If Not String.IsNullOrEmpty(msbgFormSubHeaderCaptionMargin) Then Return msbgFormSubHeaderCaptionMargin
            msbgFormSubHeaderCaptionMargin = KHSkins.KHSkin.bgFormSubHeaderCaptionMargin
            Return msbgFormSubHeaderCaptionMargin
        End Get
        Set(value As String)
            msbgFormSubHeaderCaptionMargin = value
        End Set
    End Property

    Public Property bgMinButtonImage As ImageSource
        Get
            If mobgMinButtonImage IsNot Nothing Then Return mobgMinButtonImage
            mobgMinButtonImage = KHSkins.KHSkin.bgMinButtonImage
            Return mobgMinButtonImage
        End Get
        Set(value As ImageSource)
            mobgMinButtonImage = value
        End Set
    End Property

    Public Property bgMaxButtonImage As ImageSource
        Get
            If mobgMaxButtonImage IsNot Nothing Then Return mobgMaxButtonImage
            mobgMaxButtonImage = KHSkins.KHSkin.bgMaxButtonImage
            Return mobgMaxButtonImage
        End Get
        Set(value As ImageSource)
            mobgMaxButtonImage = value
        End Set
    End Property

    Public Property bgRstButtonImage As ImageSource
        Get
            If mobgRstButtonImage IsNot Nothing Then Return mobgRstButtonImage
            mobgRstButtonImage = KHSkins.KHSkin.bgRstButtonImage
            Return mobgRstButtonImage
        End Get
        Set(value As ImageSource)
            mobgRstButtonImage = value
        End Set
    End Property

    Public Property bgClsButtonImage As ImageSource
        Get
            If mobgClsButtonImage IsNot Nothing Then Return mobgClsButtonImage
            mobgClsButtonImage = KHSkins.KHSkin.bgClsButtonImage
            Return mobgClsButtonImage
        End Get
        Set(value As ImageSource)
            mobgClsButtonImage = value
        End Set
    End Property

    Public Property DoNotShowAgain As String
        Get
            If Not String.IsNullOrEmpty(msDoNotShowAgain) Then Return msDoNotShowAgain
            msDoNotShowAgain = KHSkins.KHSkin.DoNotShowAgain
            Return msDoNotShowAgain
        End Get
        Set(value As String)
            msDoNotShowAgain = value
        End Set
    End Property

    Public Property DoNotShowAgainAndRemember As String
        Get
            If Not String.IsNullOrEmpty(msDoNotShowAgainAndRemember) Then Return msDoNotShowAgainAndRemember
            msDoNotShowAgainAndRemember = KHSkins.KHSkin.DoNotShowAgainAndRemember
            Return msDoNotShowAgainAndRemember
        End Get
        Set(value As String)
            msDoNotShowAgainAndRemember = value
        End Set
    End Property

    ''' <summary>
    ''' Percentage applied to the numeric sizes, where 100 means the skin's own sizes.
    ''' </summary>
    Public Property SizeFactor As Integer
        Get
            ' The first read installs 100 and clears every numeric cache, including values
            ' assigned through setters before this point. Overrides therefore need to be set after
            ' the factor has been read or set.
            If mnSizeFactor <> 0 Then Return mnSizeFactor
            mnSizeFactor = 100
            ResetValues()
            Return mnSizeFactor
        End Get
        Set(value As Integer)
            ' Values under 70, including 0 and negatives, fall back to 100 rather than to 70, and
            ' values over 120 are capped. So 60 becomes 100, 130 becomes 120 and 85 stays 85.
            If value < 70 Then value = 100
            If value > 120 Then value = 120
            mnSizeFactor = value
            ' Runs on every assignment, even when the value is unchanged, so setting the factor
            ' discards manual overrides of the numeric sizes.
            ResetValues()
        End Set
    End Property

    ''' <summary>
    ''' Clears only these caches, so they are recomputed with the current factor.
    ''' The strings and the images keep their cached values.
    ''' </summary>
    Public Sub ResetValues()
        mnDefaultFontSize = 0
        mnBigFontSize = 0
        mnHeaderFontSize = 0
        mnSubHeaderFontSize = 0
        mnSubSubHeaderFontSize = 0
        mnSmallHeaderFontSize = 0
        mnMediumFontSize = 0
        mnTinyFontSize = 0
        mnLittleFontSize = 0
        mnDefaultTextBoxHeight = 0
        mnDefaultTextBoxBigHeight = 0
        mnDefaultTextBoxDoubleHeight = 0
        mnDefaultTextBoxShortHeight = 0
        mnDefaultButtonWidth60 = 0
        mnDefaultButtonWidth65 = 0
        mnDefaultButtonWidth70 = 0
        mnDefaultButtonWidth80 = 0
        mnDefaultButtonWidth90 = 0
        mnDefaultButtonWidth100 = 0
        mnDefaultButtonWidth110 = 0
        mnDefaultButtonWidth150 = 0
        mnDefaultButtonWidth200 = 0
        mnDefaultButtonWidth250 = 0
        mnDefaultButtonWidth300 = 0
        ' The top left and caption sizes are not scaled, but clearing them still drops any value
        ' set on them, and they are re-read from KHSkin.
        mnbgTopLeftHeight = 0
        mnbgTopLeftWidth = 0
        mnbgFormHeaderCaptionHeight = 0
        mnbgFormSubHeaderCaptionHeight = 0
    End Sub

    ''' <summary>
    ''' Sizes a window from dimensions meant for factor 100. They are scaled by the skin instance in
    ''' the application resources and clamped to the working area of the screen that holds the
    ''' window's top left corner.
    ''' </summary>
    Public Shared Sub SetSizeFromAppSkin(ByVal oWin As Window, ByVal nWidth As Integer, ByVal nHeight As Integer)
        ' A window that sizes itself in both directions is left untouched, before any lookup or
        ' scaling.
        If oWin.SizeToContent = SizeToContent.WidthAndHeight Then Return
        Dim oAppSkin As AppSkin = Nothing
        If System.Windows.Application.Current.Resources IsNot Nothing Then
            If System.Windows.Application.Current.Resources.Contains("MyAppSkin") Then
                ' A missing key, a resource of another type or an exception during the lookup all
                ' leave oAppSkin as Nothing, and the window then gets the unscaled sizes.
                Try
                    oAppSkin = TryCast(System.Windows.Application.Current.Resources("MyAppSkin"), AppSkin)
                Catch
                End Try
            End If
        End If
        If oAppSkin IsNot Nothing Then
            ' Halves round away from zero, as for fonts: 805 at factor 90 is 724.5, which becomes
            ' 725, and 800 at 110 gives 880. Reading SizeFactor on an instance not yet initialised
            ' also clears that instance's numeric caches.
            nWidth = Math.Round(nWidth * oAppSkin.SizeFactor / 100, 0, MidpointRounding.AwayFromZero)
            nHeight = Math.Round(nHeight * oAppSkin.SizeFactor / 100, 0, MidpointRounding.AwayFromZero)
        End If
        Dim oScreen As System.Windows.Forms.Screen
        For Each oScreen In System.Windows.Forms.Screen.AllScreens
            ' A screen matches when the window's Left and Top fall in its working area, with the
            ' left and top bounds extended 5 units outward and the right and bottom bounds pulled
            ' 5 units inward. The first matching screen is used, and a window that matches none is
            ' not clamped.
            If oWin.Left >= oScreen.WorkingArea.Left - 5 And oWin.Left < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And oWin.Top >= oScreen.WorkingArea.Top - 5 And oWin.Top < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                If nWidth > oScreen.WorkingArea.Width Then nWidth = oScreen.WorkingArea.Width
                If nHeight > oScreen.WorkingArea.Height Then nHeight = oScreen.WorkingArea.Height
                Exit For
            End If
        Next
        ' Only a dimension that SizeToContent does not manage is set. With Manual both are set,
        ' with Width only the height, and with Height only the width.
        If oWin.SizeToContent <> SizeToContent.Width Then oWin.Width = nWidth
        If oWin.SizeToContent <> SizeToContent.Height Then oWin.Height = nHeight
    End Sub

End Class
