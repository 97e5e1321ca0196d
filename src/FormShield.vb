Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Design
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ixveNex.WebControls.Design

''' <summary>
''' Renders an img tag whose src points back to the page (or to ImageProviderUrl) with a query
''' string describing how to draw a challenge image, and, when a request carrying __formShieldID
''' arrives, serves that image instead of the page. On the page request, OnPreRender fills Text with
''' random characters, the Text setter stores them encrypted in view state, session or a hidden
''' field according to PersistenceMethod, and AddAttributesToRender calls BuildQueryString to write
''' every non-default setting plus the text into the src, normally as one encrypted value. On the
''' image request, OnInit runs ParseQueryString to rebuild the same settings and calls
''' GenerateImage, which paints background, glyphs, noise and border in that order before the bitmap
''' is written to the response. Encrypt and Decrypt share one TripleDES key per application, so a
''' value written by one instance can be read by another. Text is the validation property, so
''' validators compare user input against the decrypted stored string.
''' </summary>
<ToolboxBitmap(GetType(FormShield), "FormShield.bmp"), _
ToolboxData("<{0}:FormShield runat='server' />"), _
Designer(GetType(FormShieldDesigner)), _
ValidationProperty("Text")> _
Public NotInheritable Class FormShield
    Inherits WebControl

    ''' <summary>
    ''' Complete letter, digit and symbol sets, kept apart from the Default arrays below that the
    ''' working fields start from.
    ''' </summary>
    Public ReadOnly AllAlphaCharacters() As String = New String() {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}
    Public ReadOnly AllNumericCharacters() As String = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}
    Public ReadOnly AllSymbolCharacters() As String = New String() {"`", "¬", "!", """", "£", "$", "%", "^", "&", "*", "(", ")", "-", "_", "=", "+", "[", "{", "]", "}", ";", ":", "'", "@", "#", "~", "\", "|", ",", "<", ".", ">", "/", "?"}
    Public ReadOnly DefaultFonts() As String = New String() {"Arial", "Arial Black", "Arial Narrow", "Book Antiqua", "Comic Sans MS", "Courier New", "Estrangelo Edessa", "Garamond", "Haettenschweiler", "Impact", "Lucida Sans Unicode", "Times New Roman", "Verdana"}
    ''' <summary>
    ''' Holds the letters A to Z except I, L, O, S, U, V and Z; this array is what _alphaCharacters
    ''' starts as and what ResetAlphaCharacters and ShouldSerializeAlphaCharacters compare against.
    ''' </summary>
    Public ReadOnly DefaultAlphaCharacters() As String = New String() {"A", "B", "C", "D", "E", "F", "G", "H", "J", "K", "M", "N", "P", "Q", "R", "T", "W", "X", "Y"}
    ''' <summary>
    ''' Digits 1 to 9 only; 0 appears in AllNumericCharacters but not here.
    ''' </summary>
    Public ReadOnly DefaultNumericCharacters() As String = New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9"}
    Public ReadOnly DefaultSymbolCharacters() As String = New String() {"!", "%", "&", "*", "=", "@", "#", "?"}

    Private _persistenceMethod As PersistenceMethod = PersistenceMethod.ViewState
    Private _encryptQueryString As Boolean = True
    Private _renderInDesignMode As Boolean = True

    Private _imageFormat As ImageFormat = ImageFormat.Png
    Private _pixelFormat As PixelFormat = PixelFormat.Format32bppArgb
    Private _smoothingMode As SmoothingMode = SmoothingMode.AntiAlias

    Private _alternateText As String = "Protected by FormShield"
    Private _imageProviderUrl As String = String.Empty
    Private _width As Unit = 250
    Private _height As Unit = 50
    Private _imageAlign As ImageAlign = ImageAlign.NotSet

    Private _backFillStyle As FillStyle = FillStyle.Solid
    Private _backGradientStyle As GradientStyle = GradientStyle.Vertical
    Private _backHatchStyle As HatchStyle = HatchStyle.LargeGrid
    Private _backColor As Color = Color.White
    Private _backColor2 As Color = Color.Empty

    Private _foreFillStyle As FillStyle = FillStyle.Solid
    Private _foreGradientStyle As GradientStyle = GradientStyle.Vertical
    Private _foreHatchStyle As HatchStyle = HatchStyle.LargeGrid
    Private _foreColor As Color = Color.Black
    Private _foreColor2 As Color = Color.Empty
    ''' <summary>
    ''' Instance fields initialise in declaration order, so DefaultFonts and the other Default
    ''' arrays must stay declared above these fields; moved below them, these fields would start as
    ''' Nothing. The field holds the same array instance as the default, so element-wise edits
    ''' through Fonts would also change DefaultFonts.
    ''' </summary>
    Private _fonts() As String = DefaultFonts
    Private _fontStyle As FontStyle = FontStyle.Regular
    Private _alphaCharacters() As String = DefaultAlphaCharacters
    Private _numericCharacters() As String = DefaultNumericCharacters
    Private _symbolCharacters() As String = DefaultSymbolCharacters
    Private _textLength As Integer = 6
    Private _textStyle As TextStyle = TextStyle.AlphaNumeric
    Private _textCase As TextCase = TextCase.Upper
    Private _textEffect As TextEffect = TextEffect.None

    Private _noiseFillStyle As FillStyle = FillStyle.GradientHatch
    Private _noiseGradientStyle As GradientStyle = GradientStyle.Vertical
    Private _noiseHatchStyle As HatchStyle = HatchStyle.LargeGrid
    Private _noiseColor As Color = Color.Green
    Private _noiseColor2 As Color = Color.SteelBlue
    Private _noiseLevel As Integer = 50

    Private _imageBorderStyle As BorderStyle = ixveNex.WebControls.BorderStyle.Solid
    Private _imageBorderWidth As Unit = 1
    Private _imageBorderColor As Color = Color.Black

    ''' <summary>
    ''' Each instance gets its own generator seeded from CreateRandomSeed; every random choice in
    ''' text generation, effects, noise and the Random styles draws from this one sequence.
    ''' </summary>
    Private _random As New Random(CreateRandomSeed())
    ''' <summary>
    ''' Converted to UTF-8 bytes and used as the initialisation vector by both Encrypt and Decrypt,
    ''' so both sides must keep using this same field.
    ''' </summary>
    Private _secretIV As String = "SecretIV"
    ''' <summary>
    ''' Computed once per application domain and shared, so the instance that stores or emits
    ''' encrypted values and the instance serving the later image request use an identical key.
    ''' </summary>
    Private Shared ReadOnly _secretKey() As Byte = CreateSecretKey()

    <Browsable(False)> _
    Public Overrides ReadOnly Property Font() As FontInfo
        Get

            ' Hidden from the property grid because glyph fonts come from Fonts and FontStyle, not
            ' from this inherited font.
            Return MyBase.Font()
        End Get
    End Property

    <Browsable(True), DefaultValue(GetType(PersistenceMethod), "ViewState"), Category("Behavior"), Description("The persistence method to use to persist property values.")> _
    Public Property PersistenceMethod() As PersistenceMethod
        Get
            Return _persistenceMethod
        End Get
        Set(ByVal value As PersistenceMethod)
            _persistenceMethod = value
        End Set
    End Property

    <Browsable(True), DefaultValue(True), Category("Design"), Description("Whether or not the querystring should be encrypted.")> _
    Public Property EncryptQueryString() As Boolean
        Get
            Return _encryptQueryString
        End Get
        Set(ByVal value As Boolean)
            _encryptQueryString = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(PresetStyle), "NotSet"), Category("Design"), Description("Select a preset style to apply.")> _
    Public Property Preset() As PresetStyle
        Get
            ' Always reads back as NotSet, so the property grid never shows a preset as selected
            ' and choosing the same preset again still applies it.
            Return PresetStyle.NotSet
        End Get
        Set(ByVal value As PresetStyle)

            ' Filled only by the preset branches; the NotSet and Default branch leaves it
            ' unassigned and exits before PropertiesChanged would read its Length.
            Dim changingProperties As String()

            ' Reset all properties to default values
            ResetAllProperties()

            Select Case value
                Case PresetStyle.Fire

                    ' Inform the designer that these properties are changing
                    changingProperties = New String() {"BackFillStyle", "BackColor", "BackColor2", "ForeFillStyle", "ForeColor2", "TextEffect", "NoiseFillStyle", "NoiseColor", "NoiseColor2", "NoiseLevel"}
                    ' The designer must hear OnComponentChanging before any value changes so it
                    ' can record the old state for undo; PropertiesChanged after the Select sends
                    ' the matching changed notices for the same names.
                    PropertiesChanging(changingProperties)

                    BackFillStyle = FillStyle.Gradient
                    BackColor = Color.Yellow
                    BackColor2 = Color.Red

                    ForeFillStyle = FillStyle.Gradient
                    ForeColor2 = Color.Silver

                    TextEffect = TextEffect.EqualSpacingAngle

                    NoiseFillStyle = FillStyle.Hatch
                    NoiseColor = Color.Transparent
                    NoiseColor2 = Color.Orange
                    ' NoiseLevel is a divisor in DrawNoise, so 20 gives more rectangles than the
                    ' default 50; on a 250 by 50 image that is 625 instead of 250 per pass.
                    NoiseLevel = 20

                Case PresetStyle.Forest

                    changingProperties = New String() {"BackFillStyle", "BackGradientStyle", "BackHatchStyle", "BackColor", "BackColor2", "ForeColor", "TextEffect", "NoiseFillStyle", "NoiseColor", "NoiseLevel"}
                    PropertiesChanging(changingProperties)

                    BackFillStyle = FillStyle.GradientHatch
                    BackGradientStyle = GradientStyle.ForwardDiagonal
                    BackHatchStyle = HatchStyle.DottedGrid
                    BackColor = Color.YellowGreen
                    BackColor2 = Color.ForestGreen

                    ForeColor = Color.DarkGreen

                    TextEffect = TextEffect.Angle

                    NoiseFillStyle = FillStyle.Solid
                    NoiseColor = Color.Olive
                    ' At 100 a 250 by 50 image gets 125 noise rectangles per pass, half the
                    ' default amount.
                    NoiseLevel = 100

                Case PresetStyle.Sand

                    changingProperties = New String() {"BackColor", "ForeColor", "TextEffect", "NoiseFillStyle", "NoiseColor", "NoiseColor2", "NoiseLevel", "ImageBorderStyle", "ImageBorderColor"}
                    PropertiesChanging(changingProperties)

                    BackColor = Color.Khaki
                    ForeColor = Color.DarkKhaki

                    TextEffect = TextEffect.FontVariableSpacingAngle

                    NoiseFillStyle = FillStyle.Hatch
                    NoiseColor = Color.Transparent
                    NoiseColor2 = Color.Khaki
                    ' At 8 a 250 by 50 image gets 1562 noise rectangles per pass, far denser than
                    ' the default.
                    NoiseLevel = 8

                    ImageBorderStyle = ixveNex.WebControls.BorderStyle.Dash
                    ImageBorderColor = Color.Silver

                Case PresetStyle.Sea

                    changingProperties = New String() {"BackFillStyle", "BackColor", "BackColor2", "ForeFillStyle", "ForeColor", "ForeColor2", "TextEffect", "NoiseFillStyle"}
                    PropertiesChanging(changingProperties)

                    BackFillStyle = FillStyle.Gradient
                    BackColor = Color.PowderBlue
                    BackColor2 = Color.SteelBlue

                    ForeFillStyle = FillStyle.Gradient
                    ForeColor = Color.Transparent
                    ForeColor2 = Color.DarkBlue

                    TextEffect = TextEffect.VariableSpacingAngleWarp

                    NoiseFillStyle = FillStyle.None

                Case PresetStyle.ChessBoard

                    changingProperties = New String() {"BackFillStyle", "BackHatchStyle", "BackColor2", "ForeFillStyle", "ForeHatchStyle", "ForeColor", "ForeColor2", "NoiseFillStyle", "ImageBorderColor"}
                    PropertiesChanging(changingProperties)

                    BackFillStyle = FillStyle.SolidHatch
                    BackHatchStyle = HatchStyle.LargeCheckerBoard
                    BackColor2 = Color.LightGray

                    ForeFillStyle = FillStyle.Hatch
                    ForeHatchStyle = HatchStyle.LargeCheckerBoard
                    ForeColor = Color.DimGray
                    ForeColor2 = Color.DarkGray

                    NoiseFillStyle = FillStyle.None
                    ImageBorderColor = Color.Silver

                Case PresetStyle.NotSet, PresetStyle.Default

                    ' Exiting here leaves the defaults from ResetAllProperties in place; that
                    ' method already sent its own changing and changed notices, so nothing further
                    ' is reported.
                    Exit Property

            End Select

            ' Inform the designer that the properties have changed
            PropertiesChanged(changingProperties)

        End Set
    End Property

    <Browsable(True), DesignOnly(True), DefaultValue(True), Category("Design"), Description("Whether or not to render the image whilst in design mode.")> _
    Public Property RenderInDesignMode() As Boolean
        Get
            Return _renderInDesignMode
        End Get
        Set(ByVal value As Boolean)
            _renderInDesignMode = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(ImageFormat), "Png"), Category("Image"), Description("The image format to use for the image.")> _
    Public Property ImageFormat() As ImageFormat
        Get
            Return _imageFormat
        End Get
        Set(ByVal value As ImageFormat)
            _imageFormat = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(PixelFormat), "Format32bppArgb"), Category("Image"), Description("The pixel format to use for the image.")> _
    Public Property PixelFormat() As PixelFormat
        Get
            Return _pixelFormat
        End Get
        Set(ByVal value As PixelFormat)
            _pixelFormat = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(SmoothingMode), "AntiAlias"), Category("Image"), Description("The smoothing mode to use when rendering the image.")> _
    Public Property SmoothingMode() As SmoothingMode
        Get
            Return _smoothingMode
        End Get
        Set(ByVal value As SmoothingMode)
            _smoothingMode = value
        End Set
    End Property

    <Browsable(True), DefaultValue("Protected by FormShield"), Category("Image"), Description("The alternate text displayed.")> _
    Public Property AlternateText() As String
        Get
            Return _alternateText
        End Get
        Set(ByVal value As String)
            _alternateText = value
        End Set
    End Property

    <Browsable(True), DefaultValue(""), Category("Image"), Editor(GetType(System.Web.UI.Design.UrlEditor), GetType(System.Drawing.Design.UITypeEditor)), Description("The URL of an image provider.")> _
    Public Property ImageProviderUrl() As String
        Get
            Return _imageProviderUrl
        End Get
        Set(ByVal value As String)
            _imageProviderUrl = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Unit), "250px"), Category("Layout"), Description("The width of the image.")> _
    Public Overrides Property Width() As Unit
        Get
            Return _width
        End Get
        Set(ByVal value As Unit)
            ' Only pixel units are accepted because GenerateImage turns Width.Value straight into
            ' a bitmap width, and the upper bound of 1000 caps the bitmap size for values arriving
            ' in a query string.
            If value.Type <> UnitType.Pixel Then
                Throw New ArgumentException("Width must be specified in pixels.")
            Else
                If value.Value <= 0 OrElse value.Value > 1000 Then
                    Throw New ArgumentException("Width must be greater than 0px and at most 1000px.")
                Else
                    _width = value
                End If
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Unit), "50px"), Category("Layout"), Description("The height of the image.")> _
    Public Overrides Property Height() As Unit
        Get
            Return _height
        End Get
        Set(ByVal value As Unit)
            ' Same pixel-only 1 to 1000 rule as Width, since Height.Value becomes the bitmap
            ' height and the first guess of the font size.
            If value.Type <> UnitType.Pixel Then
                Throw New ArgumentException("Height must be specified in pixels.")
            Else
                If value.Value <= 0 OrElse value.Value > 1000 Then
                    Throw New ArgumentException("Height must be greater than 0px and at most 1000px.")
                Else
                    _height = value
                End If
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(ImageAlign), "NotSet"), Category("Layout"), Description("The alignment of the image in relation to other elements on the Web page.")> _
    Public Property ImageAlign() As ImageAlign
        Get
            Return _imageAlign
        End Get
        Set(ByVal value As ImageAlign)
            _imageAlign = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(FillStyle), "Solid"), Category("Background"), Description("The fill style to use for the background.")> _
    Public Property BackFillStyle() As FillStyle
        Get
            Return _backFillStyle
        End Get
        Set(ByVal value As FillStyle)
            _backFillStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(GradientStyle), "Vertical"), Category("Background"), Description("The gradient style to use for the background.")> _
    Public Property BackGradientStyle() As GradientStyle
        Get
            Return _backGradientStyle
        End Get
        Set(ByVal value As GradientStyle)
            _backGradientStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(HatchStyle), "LargeGrid"), Category("Background"), Description("The hatch style to use for the background.")> _
    Public Property BackHatchStyle() As HatchStyle
        Get
            Return _backHatchStyle
        End Get
        Set(ByVal value As HatchStyle)
            _backHatchStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "White"), Category("Background"), Description("The first color to use for the background.")> _
    Public Overrides Property BackColor() As Color
        Get
            Return _backColor
        End Get
        Set(ByVal value As Color)
            _backColor = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "Empty"), Category("Background"), Description("The second color to use for the background.")> _
    Public Property BackColor2() As Color
        Get
            Return _backColor2
        End Get
        Set(ByVal value As Color)
            _backColor2 = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(FillStyle), "Solid"), Category("Foreground"), Description("The fill style to use for the foreground.")> _
    Public Property ForeFillStyle() As FillStyle
        Get
            Return _foreFillStyle
        End Get
        Set(ByVal value As FillStyle)
            _foreFillStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(GradientStyle), "Vertical"), Category("Foreground"), Description("The gradient style to use for the foreground.")> _
    Public Property ForeGradientStyle() As GradientStyle
        Get
            Return _foreGradientStyle
        End Get
        Set(ByVal value As GradientStyle)
            _foreGradientStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(HatchStyle), "LargeGrid"), Category("Foreground"), Description("The hatch style to use for the foreground.")> _
    Public Property ForeHatchStyle() As HatchStyle
        Get
            Return _foreHatchStyle
        End Get
        Set(ByVal value As HatchStyle)
            _foreHatchStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "Black"), Category("Foreground"), Description("The first color to use for the foreground.")> _
    Public Overrides Property ForeColor() As Color
        Get
            Return _foreColor
        End Get
        Set(ByVal value As Color)
            _foreColor = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "Empty"), Category("Foreground"), Description("The second color to use for the foreground.")> _
    Public Property ForeColor2() As Color
        Get
            Return _foreColor2
        End Get
        Set(ByVal value As Color)
            _foreColor2 = value
        End Set
    End Property

    <Browsable(True), Category("Foreground"), Description("An array of font names to use to draw the text."), TypeConverter(GetType(StringArrayConverter))> _
    Public Property Fonts() As String()
        Get
            Return _fonts
        End Get
        Set(ByVal value As String())
            ' An empty array is refused because DrawForeground always reads Fonts(0) and picks
            ' Fonts(_random.Next(0, Length)).
            If value.Length = 0 Then
                Throw New ArgumentException("Fonts must contain at least one font.")
            Else
                _fonts = value
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(FontStyle), "Regular"), Category("Foreground"), Description("The font style to use when drawing the text.")> _
    Public Property FontStyle() As FontStyle
        Get
            Return _fontStyle
        End Get
        Set(ByVal value As FontStyle)
            _fontStyle = value
        End Set
    End Property

    <Browsable(True), Category("Foreground"), Description("An array of permitted alpha characters to use when generating the text."), TypeConverter(GetType(StringArrayConverter))> _
    Public Property AlphaCharacters() As String()
        Get
            Return _alphaCharacters
        End Get
        Set(ByVal value As String())
            ' At least one entry is needed because GenerateText draws an index with
            ' _random.Next(0, Length), which for length 0 would always return 0 and then fail on
            ' the lookup.
            If value.Length = 0 Then
                Throw New ArgumentException("AlphaCharacters must contain at least one character.")
            Else
                _alphaCharacters = value
            End If
        End Set
    End Property

    <Browsable(True), Category("Foreground"), Description("An array of permitted numeric characters to use when generating the text."), TypeConverter(GetType(StringArrayConverter))> _
    Public Property NumericCharacters() As String()
        Get
            Return _numericCharacters
        End Get
        Set(ByVal value As String())
            If value.Length = 0 Then
                Throw New ArgumentException("NumericCharacters must contain at least one character.")
            Else
                _numericCharacters = value
            End If
        End Set
    End Property

    <Browsable(True), Category("Foreground"), Description("An array of permitted symbol characters to use when generating the text."), TypeConverter(GetType(StringArrayConverter))> _
    Public Property SymbolCharacters() As String()
        Get
            Return _symbolCharacters
        End Get
        Set(ByVal value As String())
            If value.Length = 0 Then
                Throw New ArgumentException("SymbolCharacters must contain at least one character.")
            Else
                _symbolCharacters = value
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(6), Category("Foreground"), Description("The length of text to generate.")> _
    Public Property TextLength() As Integer
        Get
            Return _textLength
        End Get
        Set(ByVal value As Integer)
            ' GenerateText loops from 0 to TextLength - 1 and DrawForeground sizes arrays from the
            ' text length, so the value must be at least 1.
            If value <= 0 Then
                Throw New ArgumentException("TextLength must be greater than 0.")
            Else
                _textLength = value
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(TextStyle), "AlphaNumeric"), Category("Foreground"), Description("The style of text to use when generating the text.")> _
    Public Property TextStyle() As TextStyle
        Get
            Return _textStyle
        End Get
        Set(ByVal value As TextStyle)
            _textStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(TextCase), "Upper"), Category("Foreground"), Description("The case to use when generating the text.")> _
    Public Property TextCase() As TextCase
        Get
            Return _textCase
        End Get
        Set(ByVal value As TextCase)
            _textCase = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(TextEffect), "None"), Category("Foreground"), Description("The text effect to apply when drawing the text.")> _
    Public Property TextEffect() As TextEffect
        Get
            Return _textEffect
        End Get
        Set(ByVal value As TextEffect)
            _textEffect = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Text() As String
        Get
            If Not IsDesignMode Then
                ' The posted form field is keyed by UniqueID, whereas the hidden child control is
                ' found by its ID; both carry the same -Text suffix used by the setter.
                Dim formFieldName As String = Me.UniqueID + "-Text"
                Dim hiddenFieldID As String = Me.ID + "-Text"
                ' One key for view state and session; colons are swapped for dashes, and the
                ' UniqueID keeps two FormShield controls on the same page or session from
                ' overwriting each other.
                Dim stateKey As String = Me.UniqueID.Replace(":", "-") + "-Text"

                If Me.PersistenceMethod = PersistenceMethod.ViewState AndAlso Not Me.ViewState(stateKey) Is Nothing Then

                    ' Stored values are always the Base64 output of Encrypt, so each store read
                    ' goes through Decrypt before being returned.
                    Return Decrypt(CType(Me.ViewState(stateKey), String))

                ElseIf Me.PersistenceMethod = PersistenceMethod.SessionState AndAlso Not Me.Page.Session(stateKey) Is Nothing Then

                    Return Decrypt(CType(Me.Page.Session(stateKey), String))

                ElseIf Me.PersistenceMethod = PersistenceMethod.FormField Then

                    ' If the persistence method is set to FormField and in a postback then restore the Text property from the form field once, before the field exists again (otherwise the designer throws an exception that the control doesn't exist)
                    If Page.IsPostBack AndAlso Not Me.Page.Request.Form(formFieldName) Is Nothing AndAlso Me.FindControl(hiddenFieldID) Is Nothing Then
                        ' Assigning Text here creates the hidden child control with the posted
                        ' value, so the FindControl check just below succeeds on this and later
                        ' reads in the same request.
                        Me.Text = Decrypt(Me.Page.Request.Form(formFieldName))
                    End If

                    If Not Me.FindControl(hiddenFieldID) Is Nothing Then
                        Return Decrypt(DirectCast(Me.FindControl(hiddenFieldID), HtmlInputHidden).Value)
                    End If

                End If

            Else
                ' The control is in design mode so just generate a new string so that the designer is updated with the new string

                Return GenerateText()

            End If
            ' Reached when nothing has been stored yet, for example on a first request before
            ' OnPreRender runs, or when the selected store has no entry.
            Return String.Empty
        End Get
        Set(ByVal value As String)
            ' In design mode nothing is stored at all; the getter generates fresh text on each
            ' read instead.
            If Not IsDesignMode Then
                Dim hiddenFieldID As String = Me.ID + "-Text"
                Dim stateKey As String = Me.UniqueID.Replace(":", "-") + "-Text"

                If Me.PersistenceMethod = PersistenceMethod.ViewState Then
                    ' Each branch writes to its own store and then clears the other two, so after
                    ' PersistenceMethod changes between writes only one location holds the value.
                    Me.ViewState(stateKey) = Encrypt(value)

                    If IsSessionStateAvailable Then Me.Page.Session.Remove(stateKey)
                    If Not Me.FindControl(hiddenFieldID) Is Nothing Then Me.Controls.Remove(Me.FindControl(hiddenFieldID))
                ElseIf Me.PersistenceMethod = PersistenceMethod.SessionState Then
                    Me.Page.Session(stateKey) = Encrypt(value)

                    Me.ViewState.Remove(stateKey)
                    If Not Me.FindControl(hiddenFieldID) Is Nothing Then Me.Controls.Remove(Me.FindControl(hiddenFieldID))
                ElseIf Me.PersistenceMethod = PersistenceMethod.FormField Then
                    ' The hidden field is created on first write and reused afterwards; it is
                    ' added as a child control so it renders inside this control's output and
                    ' comes back on postback under UniqueID + "-Text".
                    If Me.FindControl(hiddenFieldID) Is Nothing Then
                        Dim formHiddenControl As New HtmlInputHidden

                        formHiddenControl.ID = hiddenFieldID
                        formHiddenControl.Value = Encrypt(value)

                        Me.Controls.Add(formHiddenControl)
                    Else
                        DirectCast(Me.FindControl(hiddenFieldID), HtmlInputHidden).Value = Encrypt(value)
                    End If

                    ' Remove any ViewState and SessionState data that may exist
                    Me.ViewState.Remove(stateKey)
                    If IsSessionStateAvailable Then Me.Page.Session.Remove(stateKey)
                End If
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(FillStyle), "GradientHatch"), Category("Noise"), Description("The fill style to use for the noise style.")> _
    Public Property NoiseFillStyle() As FillStyle
        Get
            Return _noiseFillStyle
        End Get
        Set(ByVal value As FillStyle)
            _noiseFillStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(GradientStyle), "Vertical"), Category("Noise"), Description("The gradient style to use for the noise.")> _
    Public Property NoiseGradientStyle() As GradientStyle
        Get
            Return _noiseGradientStyle
        End Get
        Set(ByVal value As GradientStyle)
            _noiseGradientStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(HatchStyle), "LargeGrid"), Category("Noise"), Description("The hatch style to use for the noise.")> _
    Public Property NoiseHatchStyle() As HatchStyle
        Get
            Return _noiseHatchStyle
        End Get
        Set(ByVal value As HatchStyle)
            _noiseHatchStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "Green"), Category("Noise"), Description("The first color to use for the noise.")> _
    Public Property NoiseColor() As Color
        Get
            Return _noiseColor
        End Get
        Set(ByVal value As Color)
            _noiseColor = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "SteelBlue"), Category("Noise"), Description("The second color to use for the noise.")> _
    Public Property NoiseColor2() As Color
        Get
            Return _noiseColor2
        End Get
        Set(ByVal value As Color)
            _noiseColor2 = value
        End Set
    End Property

    <Browsable(True), DefaultValue(50), Category("Noise"), Description("The level of noise generated.")> _
    Public Property NoiseLevel() As Integer
        Get
            ' Always greater than 0 because the setter rejects anything else.
            Return _noiseLevel
        End Get
        Set(ByVal value As Integer)
            ' DrawNoise divides the image area by this value to get the rectangle count, so zero
            ' or negative values are rejected; larger numbers mean less noise.
            If value <= 0 Then
                Throw New ArgumentException("NoiseLevel must be greater than 0.")
            Else
                _noiseLevel = value
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(BorderStyle), "Solid"), Category("Image Border"), Description("The border style of the image.")> _
    Public Property ImageBorderStyle() As BorderStyle
        Get
            Return _imageBorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            _imageBorderStyle = value
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Unit), "1px"), Category("Image Border"), Description("The width of the image border.")> _
    Public Property ImageBorderWidth() As Unit
        Get
            Return _imageBorderWidth
        End Get
        Set(ByVal value As Unit)
            If value.Type <> UnitType.Pixel Then
                Throw New ArgumentException("ImageBorderWidth must be specified in pixels.")
            Else
                ' A zero or negative width would give DrawBorder an empty or inverted rectangle
                ' and pen, so only positive pixel widths pass.
                If value.Value <= 0 Then
                    Throw New ArgumentException("ImageBorderWidth must be greater than 0px.")
                Else
                    _imageBorderWidth = value
                End If
            End If
        End Set
    End Property

    <Browsable(True), DefaultValue(GetType(Color), "Black"), Category("Image Border"), Description("The color to use for the image border.")> _
    Public Property ImageBorderColor() As Color
        Get
            Return _imageBorderColor
        End Get
        Set(ByVal value As Color)
            _imageBorderColor = value
        End Set
    End Property

    Private ReadOnly Property IsDesignMode() As Boolean
        Get
            ' True only when the control is sited in a designer; at run time Site is Nothing and
            ' this returns False.
            If Not Me.Site Is Nothing AndAlso Me.Site.DesignMode Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property IsSessionStateAvailable() As Boolean
        Get
            ' Session is written to only when the page requests writable session state and a
            ' session actually exists; a page marked read-only for session fails this check.
            If TypeOf Me.Page Is System.Web.SessionState.IRequiresSessionState AndAlso Not TypeOf Me.Page Is System.Web.SessionState.IReadOnlySessionState AndAlso Not Me.Context.Session Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' The base tag is img (see the constructor), so these attributes make up the rendered image
    ''' element; this runs after OnPreRender, so Text is already filled when BuildQueryString reads
    ''' it.
    ''' </summary>
    Protected Overrides Sub AddAttributesToRender(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)

        With writer
            ' Only the base URL is HTML-attribute encoded; the query string is appended as is, its
            ' values having been URL-encoded by BuildQueryString, and the final False tells the
            ' writer not to encode the whole value again.
            .AddAttribute(HtmlTextWriterAttribute.Src, HttpUtility.HtmlAttributeEncode(BuildUrl()) + BuildQueryString(), False)

            If AlternateText.Length > 0 Then .AddAttribute(HtmlTextWriterAttribute.Alt, AlternateText)
            ' Align values are written in lower case using the invariant culture so the output
            ' does not vary with the server's regional settings.
            If ImageAlign <> ImageAlign.NotSet Then .AddAttribute(HtmlTextWriterAttribute.Align, ImageAlign.ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture))

            ' Invariant culture keeps the rendered size, such as 250px, free of culture-specific
            ' number formats.
            .AddAttribute(HtmlTextWriterAttribute.Width, Width.ToString(System.Globalization.CultureInfo.InvariantCulture))
            .AddAttribute(HtmlTextWriterAttribute.Height, Height.ToString(System.Globalization.CultureInfo.InvariantCulture))

            ' Just a workaround for viewstate issues at the moment.
            If Not EncryptQueryString Then .AddAttribute(HtmlTextWriterAttribute.Value, Text)
        End With
    End Sub

    ''' <summary>
    ''' Builds the query string for the image request: __formShieldID marks the request so OnInit
    ''' intercepts it, and the settings follow as name=value pairs that ParseQueryString reads back.
    ''' Any value equal to its field initialiser is left out, because the image request starts from
    ''' those same defaults; the default values compared here must therefore stay in step with the
    ''' field initialisers, the DefaultValue attributes and ResetAllProperties.
    ''' </summary>
    Private Function BuildQueryString() As String
        Dim properties As New StringBuilder
        Dim builder As New StringBuilder

        ' The ID is included even when no settings differ from the defaults, since OnInit only
        ' checks that this parameter exists.
        builder.Append("?__formShieldID=" + Me.UniqueID.Replace(":", "-"))

        ' Only serialize/deserialize non-default values
        If Me.ImageFormat <> ImageFormat.Png Then
            properties.Append("&imageFormat=" + HttpUtility.UrlEncodeUnicode(Me.ImageFormat.ToString))
        End If

        If Me.PixelFormat <> PixelFormat.Format32bppArgb Then
            properties.Append("&pixelFormat=" + HttpUtility.UrlEncodeUnicode(Me.PixelFormat.ToString))
        End If

        If Me.SmoothingMode <> SmoothingMode.AntiAlias Then
            properties.Append("&smoothingMode=" + HttpUtility.UrlEncodeUnicode(Me.SmoothingMode.ToString))
        End If

        ' Only the numeric pixel value is sent; ParseQueryString rebuilds it with Unit.Pixel.
        If Me.Width.Value <> 250 Then properties.Append("&width=" + HttpUtility.UrlEncodeUnicode(Me.Width.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        If Me.Height.Value <> 50 Then properties.Append("&height=" + HttpUtility.UrlEncodeUnicode(Me.Height.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)))

        If Me.BackFillStyle <> FillStyle.Solid Then properties.Append("&backFillStyle=" + HttpUtility.UrlEncodeUnicode(Me.BackFillStyle.ToString))
        ' When the background is not drawn at all, its gradient, hatch and colour settings are
        ' irrelevant and are not sent.
        If Me.BackFillStyle <> FillStyle.None Then
            ' The gradient direction is only sent for fills that can use a gradient; Random is
            ' included because DrawBackground may pick a gradient fill at draw time.
            If (Me.BackFillStyle = FillStyle.Random Or Me.BackFillStyle = FillStyle.Gradient Or Me.BackFillStyle = FillStyle.GradientHatch) And Me.BackGradientStyle <> GradientStyle.Vertical Then properties.Append(" &backGradientStyle=" + HttpUtility.UrlEncodeUnicode(Me.BackGradientStyle.ToString))
            If (Me.BackFillStyle = FillStyle.Random Or Me.BackFillStyle = FillStyle.Hatch Or Me.BackFillStyle = FillStyle.SolidHatch Or Me.BackFillStyle = FillStyle.GradientHatch) And Me.BackHatchStyle <> HatchStyle.LargeGrid Then properties.Append("&backHatchStyle=" + HttpUtility.UrlEncodeUnicode(Me.BackHatchStyle.ToString))
            ' Colours are compared and sent as ARGB integers, so a named colour and an unnamed one
            ' with identical components count as equal; ParseQueryString rebuilds them with
            ' Color.FromArgb.
            If Me.BackColor.ToArgb <> Color.White.ToArgb Then properties.Append("&backColor=" + HttpUtility.UrlEncodeUnicode(Me.BackColor.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            ' The second colour is only meaningful for gradient and hatch fills, so it is skipped
            ' for a plain solid fill.
            If Me.BackFillStyle <> FillStyle.Solid And Me.BackColor2.ToArgb <> Color.Empty.ToArgb Then properties.Append("&backColor2=" + HttpUtility.UrlEncodeUnicode(Me.BackColor2.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        End If

        If Me.ForeFillStyle <> FillStyle.Solid Then properties.Append("&foreFillStyle=" + HttpUtility.UrlEncodeUnicode(Me.ForeFillStyle.ToString))
        If Me.ForeFillStyle <> FillStyle.None Then
            If (Me.ForeFillStyle = FillStyle.Random Or Me.ForeFillStyle = FillStyle.Gradient Or Me.ForeFillStyle = FillStyle.GradientHatch) And Me.ForeGradientStyle <> GradientStyle.Vertical Then properties.Append(" &foreGradientStyle=" + HttpUtility.UrlEncodeUnicode(Me.ForeGradientStyle.ToString))
            If (Me.ForeFillStyle = FillStyle.Random Or Me.ForeFillStyle = FillStyle.Hatch Or Me.ForeFillStyle = FillStyle.SolidHatch Or Me.ForeFillStyle = FillStyle.GradientHatch) And Me.ForeHatchStyle <> HatchStyle.LargeGrid Then properties.Append("&foreHatchStyle=" + HttpUtility.UrlEncodeUnicode(Me.ForeHatchStyle.ToString))
            If Me.ForeColor.ToArgb <> Color.Black.ToArgb Then properties.Append("&foreColor=" + HttpUtility.UrlEncodeUnicode(Me.ForeColor.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            If Me.ForeFillStyle <> FillStyle.Solid And Me.ForeColor2.ToArgb <> Color.Empty.ToArgb Then properties.Append("&foreColor2=" + HttpUtility.UrlEncodeUnicode(Me.ForeColor2.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))

            ' If the Fonts array is set to the default values then don't serialize it
            If ShouldSerializeFonts() Then properties.Append("&fonts=" + HttpUtility.UrlEncodeUnicode(Join(Me.Fonts, ",")))
            If Me.FontStyle <> FontStyle.Regular Then properties.Append("&fontStyle=" + HttpUtility.UrlEncodeUnicode(Me.FontStyle.ToString))

            ' If the Alpha/Numeric/Symbol Character arrays are set to the default values then don't serialize it
            If ShouldSerializeAlphaCharacters() Then properties.Append("&alphaCharacters=" + HttpUtility.UrlEncodeUnicode(Join(Me.AlphaCharacters, ",")))
            If ShouldSerializeNumericCharacters() Then properties.Append("&numericCharacters=" + HttpUtility.UrlEncodeUnicode(Join(Me.NumericCharacters, ",")))
            If ShouldSerializeSymbolCharacters() Then properties.Append("&symbolCharacters=" + HttpUtility.UrlEncodeUnicode(Join(Me.SymbolCharacters, ",")))

            If Me.TextLength <> 6 Then properties.Append("&textLength=" + HttpUtility.UrlEncodeUnicode(Me.TextLength.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            If Me.TextStyle <> TextStyle.AlphaNumeric Then properties.Append("&textStyle=" + HttpUtility.UrlEncodeUnicode(Me.TextStyle.ToString))
            If Me.TextCase <> TextCase.Upper Then properties.Append("&textCase=" + HttpUtility.UrlEncodeUnicode(Me.TextCase.ToString))
            If Me.TextEffect <> TextEffect.None Then properties.Append("&textEffect=" + HttpUtility.UrlEncodeUnicode(Me.TextEffect.ToString))
            ' The text is sent so the image request draws exactly the string stored for
            ' validation; reading Text here decrypts it from the current store.
            If Me.Text.Length > 0 Then properties.Append("&text=" + HttpUtility.UrlEncodeUnicode(Me.Text))
        End If

        If Me.NoiseFillStyle <> FillStyle.GradientHatch Then properties.Append("&noiseFillStyle=" + HttpUtility.UrlEncodeUnicode(Me.NoiseFillStyle.ToString))
        If Me.NoiseFillStyle <> FillStyle.None Then
            If (Me.NoiseFillStyle = FillStyle.Random Or Me.NoiseFillStyle = FillStyle.Gradient Or Me.NoiseFillStyle = FillStyle.GradientHatch) And Me.NoiseGradientStyle <> GradientStyle.Vertical Then properties.Append("&noiseGradientStyle=" + HttpUtility.UrlEncodeUnicode(Me.NoiseGradientStyle.ToString))
            If (Me.NoiseFillStyle = FillStyle.Random Or Me.NoiseFillStyle = FillStyle.Hatch Or Me.NoiseFillStyle = FillStyle.SolidHatch Or Me.NoiseFillStyle = FillStyle.GradientHatch) And Me.NoiseHatchStyle <> HatchStyle.LargeGrid Then properties.Append("&noiseHatchStyle=" + HttpUtility.UrlEncodeUnicode(Me.NoiseHatchStyle.ToString))
            If Me.NoiseColor.ToArgb <> Color.Green.ToArgb Then properties.Append("&noiseColor=" + HttpUtility.UrlEncodeUnicode(Me.NoiseColor.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            If Me.NoiseFillStyle <> FillStyle.Solid And Me.NoiseColor2.ToArgb <> Color.SteelBlue.ToArgb Then properties.Append("&noiseColor2=" + HttpUtility.UrlEncodeUnicode(Me.NoiseColor2.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            If Me.NoiseLevel <> 50 Then properties.Append("&noiseLevel=" + HttpUtility.UrlEncodeUnicode(Me.NoiseLevel.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        End If

        If Me.ImageBorderStyle <> ixveNex.WebControls.BorderStyle.Solid Then properties.Append("&imageBorderStyle=" + HttpUtility.UrlEncodeUnicode(Me.ImageBorderStyle.ToString))
        If Me.ImageBorderStyle <> ixveNex.WebControls.BorderStyle.None Then
            If Me.ImageBorderWidth.Value <> 1 Then properties.Append("&imageBorderWidth=" + HttpUtility.UrlEncodeUnicode(Me.ImageBorderWidth.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)))
            If Me.ImageBorderColor.ToArgb <> Color.Black.ToArgb Then properties.Append("&imageBorderColor=" + HttpUtility.UrlEncodeUnicode(Me.ImageBorderColor.ToArgb.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        End If

        ' Every appended pair starts with an ampersand, so a non-empty builder means at least one
        ' setting differs from its default.
        If properties.Length > 0 Then
            If IsDesignMode Then
                ' If the control is in design mode then do not encrypt the properties, just allow the image to regenerate a new piece of text each time
                builder.Append(properties)
            Else
                If EncryptQueryString Then
                    ' Substring(1) drops the leading ampersand so the decrypted string splits
                    ' cleanly into pairs. For example "&width=300&textLength=8" becomes
                    ' "width=300&textLength=8", is encrypted to Base64, and travels as the single
                    ' value of properties.
                    builder.Append("&properties=" + HttpUtility.UrlEncodeUnicode(Encrypt(properties.ToString.Substring(1))))
                Else
                    builder.Append(properties)
                End If
            End If
        End If

        Return builder.ToString
    End Function

    Private Function BuildUrl() As String
        Dim url As String = String.Empty

        ' A configured provider URL is resolved relative to this control, letting another page or
        ' handler serve the image.
        If ImageProviderUrl.Length > 0 Then
            url = ResolveUrl(ImageProviderUrl)
        Else
            ' At run time the image is requested from the current page path, so the same page
            ' receives the __formShieldID request and OnInit answers it.
            If (Me.Site Is Nothing OrElse Not Me.Site.DesignMode = True) AndAlso Not HttpContext.Current Is Nothing Then
                ' If not in design mode

                url = HttpContext.Current.Request.Path
            Else

                ' In the designer there is no HTTP request, so the URL of the document being
                ' edited is used instead.
                url = DirectCast(Me.Site.GetService(GetType(IWebFormsDocumentService)), IWebFormsDocumentService).DocumentUrl

            End If
        End If

        Return url
    End Function

    ''' <summary>
    ''' Converts by enum member name, so each member of the control's style enum (apart from Random)
    ''' must share its name with a member of the drawing enum, or Enum.Parse throws
    ''' ArgumentException; Random is first replaced by a randomly chosen concrete style.
    ''' </summary>
    Private Function ConvertBorderStyle(ByVal style As BorderStyle) As Drawing2D.DashStyle
        If style = ixveNex.WebControls.BorderStyle.Random Then
            Return [Enum].Parse(GetType(Drawing2D.DashStyle), GetRandomBorderStyle().ToString)
        Else
            Return [Enum].Parse(GetType(Drawing2D.DashStyle), style.ToString)
        End If
    End Function

    Private Function ConvertFontStyle(ByVal style As FontStyle) As Drawing.FontStyle
        If style = FontStyle.Random Then
            Return [Enum].Parse(GetType(Drawing.FontStyle), GetRandomFontStyle().ToString)
        Else
            Return [Enum].Parse(GetType(Drawing.FontStyle), style.ToString)
        End If
    End Function

    Private Function ConvertGradientStyle(ByVal style As GradientStyle) As Drawing2D.LinearGradientMode
        If style = GradientStyle.Random Then
            Return [Enum].Parse(GetType(Drawing2D.LinearGradientMode), GetRandomGradientStyle().ToString)
        Else
            Return [Enum].Parse(GetType(Drawing2D.LinearGradientMode), style.ToString)
        End If
    End Function

    Private Function ConvertHatchStyle(ByVal style As HatchStyle) As Drawing2D.HatchStyle
        If style = HatchStyle.Random Then
            Return [Enum].Parse(GetType(Drawing2D.HatchStyle), GetRandomHatchStyle().ToString)
        Else
            Return [Enum].Parse(GetType(Drawing2D.HatchStyle), style.ToString)
        End If
    End Function

    ''' <summary>
    ''' Maps the five listed formats to the drawing library's format objects; OnInit passes the
    ''' result to Bitmap.Save.
    ''' </summary>
    Private Function ConvertImageFormat(ByVal format As ImageFormat) As Drawing.Imaging.ImageFormat
        Select Case format
            Case ImageFormat.Bmp
                Return Drawing.Imaging.ImageFormat.Bmp
            Case ImageFormat.Gif
                Return Drawing.Imaging.ImageFormat.Gif
            Case ImageFormat.Jpeg
                Return Drawing.Imaging.ImageFormat.Jpeg
            Case ImageFormat.Png
                Return Drawing.Imaging.ImageFormat.Png
            Case ImageFormat.Tiff
                Return Drawing.Imaging.ImageFormat.Tiff
        End Select
    End Function

    Private Function ConvertPixelFormat(ByVal format As PixelFormat) As Drawing.Imaging.PixelFormat
        ' Converted by member name, so PixelFormat members must be spelled as in the drawing
        ' library's PixelFormat.
        Return [Enum].Parse(GetType(Drawing.Imaging.PixelFormat), format.ToString)
    End Function

    Private Function ConvertSmoothingMode(ByVal mode As SmoothingMode) As Drawing2D.SmoothingMode
        Return [Enum].Parse(GetType(Drawing2D.SmoothingMode), mode.ToString)
    End Function

    ''' <summary>
    ''' Reverses Encrypt: Base64 text is decoded, decrypted with the shared key and IV through a
    ''' write-mode CryptoStream into memory, and read as UTF-8. Input that is not Base64 or not
    ''' produced with this key throws, and callers do not catch it.
    ''' </summary>
    Private Function Decrypt(ByVal encryptedString As String) As String
        Dim provider As New TripleDESCryptoServiceProvider
        ' A plus sign in Base64 turns into a space after URL decoding (the properties value is
        ' decoded by the query string collection and again in ParseQueryString), so spaces are
        ' turned back into plus signs before decoding.
        Dim inputByteArray() As Byte = Convert.FromBase64String(encryptedString.Replace(" ", "+"))

        Dim ms As New IO.MemoryStream
        Dim cs As CryptoStream

        Dim IV() As Byte = Encoding.UTF8.GetBytes(_secretIV)

        cs = New CryptoStream(ms, provider.CreateDecryptor(_secretKey, IV), CryptoStreamMode.Write)
        cs.Write(inputByteArray, 0, inputByteArray.Length)
        ' FlushFinalBlock processes the last block and strips the padding; without it the final
        ' bytes would be missing from the memory stream.
        cs.FlushFinalBlock()

        Return Encoding.UTF8.GetString(ms.ToArray)
    End Function

    ''' <summary>
    ''' Used by the ShouldSerialize functions to decide whether an array still equals its default.
    ''' Arrays match only with equal length and equal strings in the same order, so {"A","B"}
    ''' against {"B","A"} is False.
    ''' </summary>
    Private Function DoStringArraysMatch(ByVal array1() As String, ByVal array2() As String) As Boolean
        ' If the arrays don't have the same length, they don't match

        If array1.Length <> array2.Length Then Return False

        ' Otherwise, check each string element until a mismatch is found

        For i As Integer = 0 To array2.Length - 1
            ' String.Equals compares ordinally, so "a" and "A" count as different entries.
            If Not array1(i).Equals(array2(i)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Paints the whole area with the background fill. Solid and SolidHatch start with BackColor,
    ''' Gradient and GradientHatch run a linear gradient from BackColor to BackColor2, and Hatch
    ''' draws BackColor2 lines on BackColor. The two combined styles then add a second pass of
    ''' BackColor2 hatch lines over a transparent ground, so the first layer stays visible between
    ''' the lines.
    ''' </summary>
    Private Sub DrawBackground(ByVal canvas As System.Drawing.Graphics, ByVal area As System.Drawing.RectangleF)
        Dim fillBrush As Drawing.Brush
        ' Both styles are converted up front even if the chosen fill ignores them, so a Random
        ' gradient or hatch style always takes its numbers from _random.
        Dim gradientMode As Drawing2D.LinearGradientMode = ConvertGradientStyle(Me.BackGradientStyle)
        Dim hatch As Drawing2D.HatchStyle = ConvertHatchStyle(Me.BackHatchStyle)

        Dim fill As FillStyle
        ' Random is resolved once per call, so the fill choice and the hatch overlay test below
        ' agree with each other.
        If Me.BackFillStyle = FillStyle.Random Then
            fill = GetRandomFillStyle()
        Else
            fill = Me.BackFillStyle
        End If

        If fill = FillStyle.Solid Or fill = FillStyle.SolidHatch Then
            fillBrush = New Drawing.SolidBrush(Me.BackColor)
        ElseIf fill = FillStyle.Gradient Or fill = FillStyle.GradientHatch Then
            fillBrush = New Drawing2D.LinearGradientBrush(area, Me.BackColor, Me.BackColor2, gradientMode)
        ElseIf fill = FillStyle.Hatch Then
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.BackColor2, Me.BackColor)
        End If

        ' The brush assigned above must be set by one of the three branches; a style outside
        ' Solid, Gradient, Hatch and their hatch combinations would reach FillRectangle with no
        ' brush.
        canvas.FillRectangle(fillBrush, area)
        fillBrush.Dispose()

        If fill = FillStyle.SolidHatch Or fill = FillStyle.GradientHatch Then
            ' The transparent background lets this hatch sit on top of the first fill instead of
            ' replacing it.
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.BackColor2, Drawing.Color.Transparent)

            canvas.FillRectangle(fillBrush, area)
            fillBrush.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the frame inside the bitmap with the border colour, dash style and width. A pen is
    ''' centred on the line it strokes, so the rectangle is inset by half the pen width: with width
    ''' 4 on a 250 by 50 image it starts at (2, 2) with size 246 by 46, and the stroke covers 0 to 4
    ''' and 246 to 250 on each axis.
    ''' </summary>
    Private Sub DrawBorder(ByVal canvas As System.Drawing.Graphics, ByVal area As System.Drawing.RectangleF)
        Dim borderPen As New System.Drawing.Pen(Me.ImageBorderColor)

        borderPen.DashStyle = ConvertBorderStyle(Me.ImageBorderStyle)
        borderPen.Width = CType(Me.ImageBorderWidth.Value, Integer)

        If CType(Me.ImageBorderWidth.Value, Integer) = 1 Then
            ' A 1-pixel rectangle at width - 1 and height - 1 keeps the right and bottom edges on
            ' the last row and column instead of one past them.
            canvas.DrawRectangle(borderPen, 0, 0, area.Width - 1, area.Height - 1)
        Else
            ' If the ImageBorderWidth is greather than 1 then adjust the drawing position so that all borders are rendered within the bitmap
            canvas.DrawRectangle(borderPen, CType(Me.ImageBorderWidth.Value, Integer) / 2.0F, CType(Me.ImageBorderWidth.Value, Integer) / 2.0F, area.Width - CType(Me.ImageBorderWidth.Value, Integer), area.Height - CType(Me.ImageBorderWidth.Value, Integer))
        End If
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Turns Text into a single glyph path and fills it. It first finds the largest Arial size at
    ''' which the whole string fits the area, shrinks it by an eighth, then measures each character
    ''' in its own font, spreads the spare width according to the spacing effects, places each glyph
    ''' left to right with optional rotation, optionally warps the whole path, and finally fills it
    ''' like the background with the Fore colours.
    ''' </summary>
    Private Sub DrawForeground(ByVal canvas As System.Drawing.Graphics, ByVal area As System.Drawing.RectangleF)
        Dim spacing As Single

        Dim emSize As Single = area.Height + 1

        Dim drawingFontStyle As Drawing.FontStyle = ConvertFontStyle(Me.FontStyle)

        Dim fillBrush As Drawing.Brush

        Dim gradientMode As Drawing2D.LinearGradientMode = ConvertGradientStyle(Me.ForeGradientStyle)
        Dim hatch As Drawing2D.HatchStyle = ConvertHatchStyle(Me.ForeHatchStyle)

        ' Determine the optimal font size
        Dim textFont As Drawing.Font
        Dim textSize As Drawing.SizeF

        ' Starts one pixel above the area height and steps down a pixel at a time until the whole
        ' string fits both width and height; for a 50 pixel image the first size tried is 50.
        Do
            emSize -= 1
            textFont = New Drawing.Font("Arial", emSize, drawingFontStyle, GraphicsUnit.Pixel)
            ' GenericDefault includes the usual padding around text, so the size found here leaves
            ' some margin.
            textSize = canvas.MeasureString(Text, textFont, Drawing.PointF.Empty, Drawing.StringFormat.GenericDefault)
            textFont.Dispose()
        Loop While textSize.Width > area.Width Or textSize.Height > area.Height

        ' Adjust the font size slightly so that it sits nicely within the image
        emSize -= emSize / 8

        ' Determine the size of each character in the string
        Dim i, j As Integer
        Dim characterSize() As Single = New Single(Text.Length - 1) {}
        Dim characterFont() As String = New String(Text.Length - 1) {}
        Dim totalSize As Single
        Dim fill As FillStyle

        Dim effect As TextEffect
        If Me.TextEffect = TextEffect.Random Then
            effect = GetRandomTextEffect()
        Else
            effect = Me.TextEffect
        End If

        For i = 0 To Text.Length - 1

            ' With the Font effect each character gets a font picked at random from Fonts;
            ' otherwise every character uses Fonts(0).
            If (effect And TextEffect.Font) <> 0 Then
                characterFont(i) = Fonts(_random.Next(0, Fonts.Length))
            Else
                characterFont(i) = Fonts(0)
            End If

            textFont = New Drawing.Font(characterFont(i), emSize, drawingFontStyle, GraphicsUnit.Pixel)
            ' GenericTypographic measures without padding, so the widths summed into totalSize are
            ' close to the glyphs' real widths and are used as advance widths below.
            characterSize(i) = canvas.MeasureString(Text.Substring(i, 1), textFont, Drawing.PointF.Empty, Drawing.StringFormat.GenericTypographic).Width
            textFont.Dispose()

            totalSize += characterSize(i)

            ' Spacing can only be worked out once all widths are known, so this runs on the last
            ' character: the free width minus a 10 pixel margin is shared among the gaps. Example:
            ' width 250, measured total 150 and 6 characters give (250 - 150 - 10) / 5 = 18 pixels
            ' per gap.
            If ((effect And TextEffect.EqualSpacing) <> 0 Or (effect And TextEffect.VariableSpacing) <> 0) AndAlso i = Text.Length - 1 Then
                spacing = (area.Width - totalSize - 10) / (Text.Length - 1)

                totalSize = 0
                For j = 0 To Text.Length - 1
                    If j <> Text.Length - 1 Then
                        If (effect And TextEffect.EqualSpacing) <> 0 Then
                            ' Equal spacing adds the full share after each character except the
                            ' last; continuing the example the total becomes 240, so the text
                            ' starts at x = (250 - 240) / 2 = 5.
                            characterSize(j) += spacing
                        ElseIf (effect And TextEffect.VariableSpacing) <> 0 Then
                            ' Variable spacing adds a random 0 to spacing - 1 pixels per gap;
                            ' Math.Max keeps the upper bound at zero when the text already fills
                            ' the width and spacing comes out negative.
                            characterSize(j) += _random.Next(0, CInt(Math.Max(0, spacing)))
                        End If
                    End If

                    totalSize += characterSize(j)
                Next
            End If
        Next

        Dim glyphPath As New Drawing2D.GraphicsPath

        ' Centres the text horizontally using the total advance width, including any added
        ' spacing.
        Dim x As Single = (area.Width - totalSize) / 2
        textFont = New Drawing.Font("Arial", emSize, drawingFontStyle, GraphicsUnit.Pixel)
        ' Vertical placement uses the Arial line height at the final size, so all glyphs share one
        ' baseline position regardless of their own font.
        Dim y As Single = (area.Height - textFont.GetHeight(canvas)) / 2
        textFont.Dispose()

        Dim thisGlyph As Drawing2D.GraphicsPath
        For i = 0 To Text.Length - 1

            thisGlyph = New Drawing2D.GraphicsPath
            textFont = New Drawing.Font(characterFont(i), emSize, drawingFontStyle, GraphicsUnit.Pixel)

            Dim matrix As New Drawing2D.Matrix

            ' Each glyph is built at the origin so the rotation below turns it about its own
            ' centre before it is moved into place.
            thisGlyph.AddString(Text.Substring(i, 1), textFont.FontFamily, textFont.Style, textFont.Size, Drawing.PointF.Empty, Drawing.StringFormat.GenericTypographic)

            If (effect And TextEffect.Angle) <> 0 Then
                textSize = canvas.MeasureString(Text.Substring(i, 1), textFont, Drawing.PointF.Empty, Drawing.StringFormat.GenericTypographic)
                ' Random.Next excludes the upper bound, so the angle is a whole number of degrees
                ' from -10 to 9.
                matrix.RotateAt(_random.Next(-10, 10), New Drawing.PointF(textSize.Width / 2, textSize.Height / 2), Drawing2D.MatrixOrder.Append)
            End If

            ' Appended after the rotation so the glyph is rotated first and then moved to its slot
            ' at (x, y).
            matrix.Translate(x, y, Drawing2D.MatrixOrder.Append)

            thisGlyph.Transform(matrix)
            glyphPath.AddPath(thisGlyph, False)
            thisGlyph.Dispose()
            matrix.Dispose()
            textFont.Dispose()

            ' Advances by the width including the added spacing, keeping glyph positions
            ' consistent with the totalSize used to centre them.
            x += characterSize(i)
        Next

        ' Warp the glyph path
        If (effect And TextEffect.Warp) <> 0 Then
            Dim bezierPoints As Drawing.PointF() = New Drawing.PointF(3) {}
            ' Each corner of the warp target moves inward from its own corner by up to a quarter
            ' of the width and height; on a 250 by 50 image the top-left point lands within 0 to
            ' 62.25 across and 0 to 12.25 down.
            bezierPoints(0) = New Drawing.PointF(_random.Next(0, CInt(area.Width)) / 4, _random.Next(0, CInt(area.Height)) / 4)
            bezierPoints(1) = New Drawing.PointF(area.Width - _random.Next(0, CInt(area.Width)) / 4, _random.Next(0, CInt(area.Height)) / 4)
            bezierPoints(2) = New Drawing.PointF(_random.Next(0, CInt(area.Width)) / 4, area.Height - _random.Next(0, CInt(area.Height)) / 4)
            bezierPoints(3) = New Drawing.PointF(area.Width - _random.Next(0, CInt(area.Width)) / 4, area.Height - _random.Next(0, CInt(area.Height)) / 4)

            ' Warp maps the area rectangle onto the four-point shape, bending all glyphs together.
            glyphPath.Warp(bezierPoints, area)
        End If

        If Me.ForeFillStyle = FillStyle.Random Then
            fill = GetRandomFillStyle()
        Else
            fill = Me.ForeFillStyle
        End If

        If fill = FillStyle.Solid Or fill = FillStyle.SolidHatch Then
            fillBrush = New Drawing.SolidBrush(Me.ForeColor)
        ElseIf fill = FillStyle.Gradient Or fill = FillStyle.GradientHatch Then
            fillBrush = New Drawing2D.LinearGradientBrush(area, Me.ForeColor, Me.ForeColor2, gradientMode)
        ElseIf fill = FillStyle.Hatch Then
            ' In a plain Hatch fill ForeColor2 draws the lines and ForeColor fills between them,
            ' inside the glyph outlines only.
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.ForeColor2, Me.ForeColor)
        End If

        canvas.FillPath(fillBrush, glyphPath)
        fillBrush.Dispose()

        ' If required render the HatchBrush in a shade of the Forecolor
        If fill = FillStyle.SolidHatch Or fill = FillStyle.GradientHatch Then
            ' The combined styles add ForeColor2 hatch lines over a transparent ground so the
            ' first glyph fill shows through.
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.ForeColor2, Drawing.Color.Transparent)

            canvas.FillPath(fillBrush, glyphPath)
            fillBrush.Dispose()
        End If
        glyphPath.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the stored text with a fresh random string. OnPreRender only regenerates on the
    ''' first request or when no text is stored, so a page that wants new text on a postback (for
    ''' example after a failed check) calls this before rendering.
    ''' </summary>
    Public Sub DrawNewText()
        Text = GenerateText()
    End Sub

    ''' <summary>
    ''' Scatters small rectangles over the area using the noise colours, in one pass or, for the
    ''' hatch combinations, two. The count per pass comes from area / NoiseLevel and each
    ''' rectangle's side is below pixelLength; on a 250 by 50 image with level 50 the loop runs 0 to
    ''' 250, drawing 251 rectangles, each at most 4 by 4.
    ''' </summary>
    Private Sub DrawNoise(ByVal canvas As System.Drawing.Graphics, ByVal area As System.Drawing.RectangleF)
        Dim fillBrush As Drawing.Brush
        Dim gradientMode As Drawing2D.LinearGradientMode = ConvertGradientStyle(Me.NoiseGradientStyle)
        Dim hatch As Drawing2D.HatchStyle = ConvertHatchStyle(Me.NoiseHatchStyle)

        Dim fill As FillStyle
        If Me.NoiseFillStyle = FillStyle.Random Then
            fill = GetRandomFillStyle()
        Else
            fill = Me.NoiseFillStyle
        End If

        If fill = FillStyle.Solid Or fill = FillStyle.SolidHatch Then
            fillBrush = New Drawing.SolidBrush(Me.NoiseColor)
        ElseIf fill = FillStyle.Gradient Or fill = FillStyle.GradientHatch Then
            fillBrush = New Drawing2D.LinearGradientBrush(area, Me.NoiseColor, Me.NoiseColor2, gradientMode)
        ElseIf fill = FillStyle.Hatch Then
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.NoiseColor2, Me.NoiseColor)
        End If

        Dim i As Integer
        Dim imageHeight As Integer = CType(area.Height, Integer)
        ' Side length scales with the larger dimension but never drops below 2, because
        ' Random.Next(0, 2) can still yield a 1 pixel side; a 1000 pixel wide image allows sides
        ' up to 19.
        Dim pixelLength As Integer = Math.Max(2, CType(Math.Max(area.Width, area.Height) / 50, Integer))
        Dim imageWidth As Integer = CType(area.Width, Integer)

        ' VB's / divides as floating point and CType rounds the result to the nearest whole number
        ' to get the loop bound.
        For i = 0 To CType(area.Width * area.Height / Me.NoiseLevel, Integer)
            canvas.FillRectangle(fillBrush, _random.Next(0, imageWidth), _random.Next(0, imageHeight), _random.Next(0, pixelLength), _random.Next(0, pixelLength))
        Next
        fillBrush.Dispose()

        If fill = FillStyle.SolidHatch Or fill = FillStyle.GradientHatch Then

            ' The second pass uses a hatch brush over a transparent ground, so its rectangles show
            ' only hatch lines in NoiseColor2.
            fillBrush = New Drawing2D.HatchBrush(hatch, Me.NoiseColor2, Drawing.Color.Transparent)

            For i = 0 To CType(area.Width * area.Height / Me.NoiseLevel, Integer)
                canvas.FillRectangle(fillBrush, _random.Next(0, imageWidth), _random.Next(0, imageHeight), _random.Next(0, pixelLength), _random.Next(0, pixelLength))
            Next
            fillBrush.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Encodes the string as UTF-8, encrypts it with TripleDES using the shared key and _secretIV,
    ''' and returns Base64. Base64 can contain plus, slash and equals, which is why BuildQueryString
    ''' URL-encodes the result and Decrypt turns spaces back into plus signs.
    ''' </summary>
    Private Function Encrypt(ByVal decryptedString As String) As String
        Dim bytIn() As Byte = Encoding.UTF8.GetBytes(decryptedString)
        Dim provider As New TripleDESCryptoServiceProvider
        Dim ms As New IO.MemoryStream
        Dim cs As CryptoStream

        Dim IV() As Byte = Encoding.UTF8.GetBytes(_secretIV)

        cs = New CryptoStream(ms, provider.CreateEncryptor(_secretKey, IV), CryptoStreamMode.Write)
        cs.Write(bytIn, 0, bytIn.Length)
        cs.FlushFinalBlock()

        Return Convert.ToBase64String(ms.ToArray)
    End Function

    ''' <summary>
    ''' Builds the finished bitmap at the configured size and pixel format. Layers go background,
    ''' glyphs, noise and border, so noise lies over the text and the border sits on top of
    ''' everything; any layer whose fill or border style is None is skipped. The caller owns the
    ''' returned bitmap and must dispose it, as OnInit does with Using.
    ''' </summary>
    Public Function GenerateImage() As Drawing.Bitmap
        Dim output As New Drawing.Bitmap(CType(Me.Width.Value, Integer), CType(Me.Height.Value, Integer), ConvertPixelFormat(Me.PixelFormat))
        Dim canvas As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(output)
        Dim area As New System.Drawing.RectangleF(0, 0, output.Width, output.Height)
        Dim originalSmoothing As Drawing2D.SmoothingMode = ConvertSmoothingMode(Me.SmoothingMode)

        canvas.SmoothingMode = originalSmoothing

        If Me.BackFillStyle <> FillStyle.None Then DrawBackground(canvas, area)
        If Me.ForeFillStyle <> FillStyle.None Then
            ' Text rendering is set to antialiased only when glyphs are drawn; glyphs are filled
            ' as paths, so the shape smoothing comes from SmoothingMode as well.
            canvas.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            DrawForeground(canvas, area)
        End If
        If Me.NoiseFillStyle <> FillStyle.None Then DrawNoise(canvas, area)

        If Me.ImageBorderStyle <> ixveNex.WebControls.BorderStyle.None Then
            ' Set the SmoothingMode to default
            canvas.SmoothingMode = Drawing2D.SmoothingMode.Default

            DrawBorder(canvas, area)

            ' Reset the SmoothingMode back to the original SmoothingMode
            canvas.SmoothingMode = originalSmoothing
        End If

        canvas.Dispose()
        Return output
    End Function

    ''' <summary>
    ''' Builds a string of TextLength characters. For each position one candidate is taken from
    ''' every enabled set (alpha, numeric, symbols), the case is applied, and one candidate is kept
    ''' at random. With AlphaNumeric a position might gather "K7" and keep either with equal chance,
    ''' so each enabled set is equally likely whatever its size. Random style and case are resolved
    ''' once per call and apply to the whole string.
    ''' </summary>
    Private Function GenerateText() As String
        Dim character As String
        Dim returnText As New StringBuilder

        Dim i As Integer

        Dim charStyle As TextStyle
        If Me.TextStyle = TextStyle.Random Then
            charStyle = GetRandomTextStyle()
        Else
            charStyle = Me.TextStyle
        End If

        Dim caseStyle As TextCase
        If Me.TextCase = TextCase.Random Then
            caseStyle = GetRandomTextCase()
        Else
            caseStyle = Me.TextCase
        End If

        For i = 0 To TextLength - 1
            ' TextStyle is treated as bit flags, so a combined value enables several sets at once.
            If (charStyle And TextStyle.Alpha) <> 0 Then
                character = character + AlphaCharacters(_random.Next(0, AlphaCharacters.Length))
            End If

            If (charStyle And TextStyle.Numeric) <> 0 Then
                character = character + NumericCharacters(_random.Next(0, NumericCharacters.Length))
            End If

            If (charStyle And TextStyle.Symbols) <> 0 Then
                character = character + SymbolCharacters(_random.Next(0, SymbolCharacters.Length))
            End If

            Select Case caseStyle
                Case TextCase.Lower
                    character = character.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                ' Mixed case is decided per position, and it affects only letters, since digits
                ' and symbols are unchanged by ToUpper and ToLower.
                Case TextCase.Mixed
                    If _random.Next(0, 2) = 0 Then
                        character = character.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        character = character.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    End If
                Case TextCase.Upper
                    character = character.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            End Select

            If character.Length > 1 Then
                ' Chooses one of the gathered candidates; with a single enabled set the candidate
                ' is used as is.
                character = character.Substring(_random.Next(0, character.Length), 1)
            End If

            returnText.Append(character)
            ' character is appended to on each pass, so it must be emptied before the next
            ' position.
            character = String.Empty
        Next

        Return returnText.ToString
    End Function

    ''' <summary>
    ''' Enum.GetNames lists names in order of their underlying values; starting at index 2 leaves
    ''' out the two lowest-valued members of BorderStyle from the random pick.
    ''' </summary>
    Private Function GetRandomBorderStyle() As BorderStyle
        Dim borderStyleNames() As String = [Enum].GetNames(GetType(BorderStyle))
        Return [Enum].Parse(GetType(BorderStyle), borderStyleNames(_random.Next(2, borderStyleNames.Length)))
    End Function

    ''' <summary>
    ''' Also starts at index 2, so the two lowest-valued FillStyle members are never chosen at
    ''' random.
    ''' </summary>
    Private Function GetRandomFillStyle() As FillStyle
        Dim fillStyleNames() As String = [Enum].GetNames(GetType(FillStyle))
        Return [Enum].Parse(GetType(FillStyle), fillStyleNames(_random.Next(2, fillStyleNames.Length)))
    End Function

    Private Function GetRandomFontStyle() As FontStyle
        Dim fontStyleNames() As String = [Enum].GetNames(GetType(FontStyle))
        ' The upper bound Length - 1 is exclusive, so the highest-valued FontStyle member is never
        ' picked; the same bound is used for gradient, hatch, case and text style below.
        Return [Enum].Parse(GetType(FontStyle), fontStyleNames(_random.Next(0, fontStyleNames.Length - 1)))
    End Function

    Private Function GetRandomGradientStyle() As GradientStyle
        Dim gradientStyleNames() As String = [Enum].GetNames(GetType(GradientStyle))
        Return [Enum].Parse(GetType(GradientStyle), gradientStyleNames(_random.Next(0, gradientStyleNames.Length - 1)))
    End Function

    Private Function GetRandomHatchStyle() As HatchStyle
        Dim hatchStyleNames() As String = [Enum].GetNames(GetType(HatchStyle))
        Return [Enum].Parse(GetType(HatchStyle), hatchStyleNames(_random.Next(0, hatchStyleNames.Length - 1)))
    End Function

    Private Function GetRandomTextCase() As TextCase
        Dim textCaseNames() As String = [Enum].GetNames(GetType(TextCase))
        Return [Enum].Parse(GetType(TextCase), textCaseNames(_random.Next(0, textCaseNames.Length - 1)))
    End Function

    Private Function GetRandomTextEffect() As TextEffect
        Dim effectsNames() As String = [Enum].GetNames(GetType(TextEffect))
        ' Like the border and fill pickers, the two lowest-valued TextEffect members are skipped.
        Return [Enum].Parse(GetType(TextEffect), effectsNames(_random.Next(2, effectsNames.Length)))
    End Function

    Private Function GetRandomTextStyle() As TextStyle
        Dim textStyleNames() As String = [Enum].GetNames(GetType(TextStyle))
        Return [Enum].Parse(GetType(TextStyle), textStyleNames(_random.Next(0, textStyleNames.Length - 1)))
    End Function

    Private Function GetSecretKey() As String
        ' Return the first eight characters of the machine name concatentate with the OSVersion.
        Return (System.Environment.MachineName + System.Environment.OSVersion.ToString).Replace(" ", "").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Produces the shared TripleDES key. MachineKey.Encode signs a fixed input with the
    ''' application's validation key, and that signed text is stretched by Rfc2898DeriveBytes into
    ''' KeySize / 8 bytes. The bytes are set on and read back from provider.Key, so the provider
    ''' checks them before they are returned.
    ''' </summary>
    Private Shared Function CreateSecretKey() As Byte()
        Dim provider As New TripleDESCryptoServiceProvider
        ' Derive the key from the application's machine key, so that it holds across restarts and on every server that shares the <machineKey>
        Dim machineSigned As String = System.Web.Security.MachineKey.Encode(Encoding.UTF8.GetBytes("FormShield"), System.Web.Security.MachineKeyProtection.Validation)
        provider.Key = New Rfc2898DeriveBytes(machineSigned, Encoding.UTF8.GetBytes("FormShield")).GetBytes(provider.KeySize \ 8)
        Return provider.Key
    End Function

    ''' <summary>
    ''' Four bytes from the cryptographic generator become the Int32 seed, so instances created at
    ''' the same moment do not share the sequence that a time-based default seed would give them.
    ''' </summary>
    Private Shared Function CreateRandomSeed() As Integer
        Dim seedBytes(3) As Byte
        Dim generator As New RNGCryptoServiceProvider
        generator.GetBytes(seedBytes)
        Return BitConverter.ToInt32(seedBytes, 0)
    End Function

    ''' <summary>
    ''' Turns the request into an image response when __formShieldID is present. Only the presence
    ''' of that parameter is checked, not its value. Settings are rebuilt from the query string, the
    ''' bitmap is drawn and saved to memory, and Response.End stops all further page processing, so
    ''' nothing after this control's Init runs for that request.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)

        If Me.Site Is Nothing OrElse Not Me.Site.DesignMode = True Then
            ' If not in design mode

            If Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Request.QueryString("__formShieldID") Is Nothing Then
                Dim stream As New System.IO.MemoryStream()

                ' Parse the QueryString and re-create the required properties
                ParseQueryString()
                Using image As Drawing.Bitmap = GenerateImage()
                    image.Save(stream, ConvertImageFormat(Me.ImageFormat))
                End Using

                With HttpContext.Current
                    .Response.Clear()
                    ' The content type is "image/" plus the lower-case format name, for example
                    ' image/png for the default.
                    .Response.ContentType = "image/" + Me.ImageFormat.ToString.ToLower(System.Globalization.CultureInfo.InvariantCulture)

                    .Response.BinaryWrite(stream.ToArray)
                    .Response.End()
                End With
            End If
        End If
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)

        ' Text is generated on the first request and whenever nothing is stored; on a postback
        ' with stored text the same string is kept, so the image and the stored value still agree
        ' when the form is checked.
        If Not Me.Page.IsPostBack Or Me.Text.Length = 0 Then Me.Text = GenerateText()
    End Sub

    ''' <summary>
    ''' Rebuilds settings for the image request. An encrypted properties value is decrypted and
    ''' split into name=value pairs; otherwise the plain query string is used. Every value is
    ''' URL-decoded once more and assigned through the public properties, so the same range checks
    ''' apply and out-of-range input throws ArgumentException, and badly formed enum or number
    ''' values throw too.
    ''' </summary>
    Private Sub ParseQueryString()
        Dim i As Integer
        Dim queryString As System.Collections.Specialized.NameValueCollection

        If Not HttpContext.Current.Request.QueryString("properties") Is Nothing Then
            ' Decrypt receives text after two rounds of URL decoding, which is why it converts
            ' spaces back into plus signs.
            Dim pairs() As String = Decrypt(HttpUtility.UrlDecode(HttpContext.Current.Request.QueryString("properties"))).Split("&"c)
            queryString = New System.Collections.Specialized.NameValueCollection

            For i = 0 To pairs.Length - 1
                ' Each pair is split at its first equals sign, so a value containing equals signs
                ' stays whole; a pair with no equals sign makes Substring throw.
                queryString.Add(pairs(i).Substring(0, pairs(i).IndexOf("=")), pairs(i).Substring(pairs(i).IndexOf("=") + 1))
            Next
        Else
            queryString = HttpContext.Current.Request.QueryString
        End If

        ' Read before text, so the Text assignment further down goes to the store this setting
        ' selects.
        If Not queryString("persistenceMethod") Is Nothing Then Me.PersistenceMethod = [Enum].Parse(GetType(PersistenceMethod), HttpUtility.UrlDecode(queryString("persistenceMethod")))
        If Not queryString("imageFormat") Is Nothing Then Me.ImageFormat = [Enum].Parse(GetType(ImageFormat), HttpUtility.UrlDecode(queryString("imageFormat")))
        If Not queryString("pixelFormat") Is Nothing Then Me.PixelFormat = [Enum].Parse(GetType(PixelFormat), HttpUtility.UrlDecode(queryString("pixelFormat")))
        If Not queryString("smoothingMode") Is Nothing Then Me.SmoothingMode = [Enum].Parse(GetType(SmoothingMode), HttpUtility.UrlDecode(queryString("smoothingMode")))
        ' Unit.Pixel gives a pixel unit, which the Width setter requires.
        If Not queryString("width") Is Nothing Then Me.Width = Unit.Pixel(CInt(HttpUtility.UrlDecode(queryString("width"))))
        If Not queryString("height") Is Nothing Then Me.Height = Unit.Pixel(CInt(HttpUtility.UrlDecode(queryString("height"))))
        If Not queryString("backFillStyle") Is Nothing Then Me.BackFillStyle = [Enum].Parse(GetType(FillStyle), HttpUtility.UrlDecode(queryString("backFillStyle")))
        If Not queryString("backGradientStyle") Is Nothing Then Me.BackGradientStyle = [Enum].Parse(GetType(GradientStyle), HttpUtility.UrlDecode(queryString("backGradientStyle")))
        If Not queryString("backHatchStyle") Is Nothing Then Me.BackHatchStyle = [Enum].Parse(GetType(HatchStyle), HttpUtility.UrlDecode(queryString("backHatchStyle")))
        If Not queryString("backColor") Is Nothing Then Me.BackColor = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("backColor"))))
        If Not queryString("backColor2") Is Nothing Then Me.BackColor2 = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("backColor2"))))
        If Not queryString("foreFillStyle") Is Nothing Then Me.ForeFillStyle = [Enum].Parse(GetType(FillStyle), HttpUtility.UrlDecode(queryString("foreFillStyle")))
        If Not queryString("foreGradientStyle") Is Nothing Then Me.ForeGradientStyle = [Enum].Parse(GetType(GradientStyle), HttpUtility.UrlDecode(queryString("foreGradientStyle")))
        If Not queryString("foreHatchStyle") Is Nothing Then Me.ForeHatchStyle = [Enum].Parse(GetType(HatchStyle), HttpUtility.UrlDecode(queryString("foreHatchStyle")))
        If Not queryString("foreColor") Is Nothing Then Me.ForeColor = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("foreColor"))))
        If Not queryString("foreColor2") Is Nothing Then Me.ForeColor2 = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("foreColor2"))))
        ' Split on commas mirrors the comma Join in BuildQueryString; an empty value splits to one
        ' empty entry and so still passes the non-empty check.
        If Not queryString("fonts") Is Nothing Then Me.Fonts = HttpUtility.UrlDecode(queryString("fonts")).Split(","c)
        If Not queryString("fontStyle") Is Nothing Then Me.FontStyle = [Enum].Parse(GetType(FontStyle), HttpUtility.UrlDecode(queryString("fontStyle")))
        If Not queryString("alphaCharacters") Is Nothing Then Me.AlphaCharacters = HttpUtility.UrlDecode(queryString("alphaCharacters")).Split(","c)
        If Not queryString("numericCharacters") Is Nothing Then Me.NumericCharacters = HttpUtility.UrlDecode(queryString("numericCharacters")).Split(","c)
        If Not queryString("symbolCharacters") Is Nothing Then Me.SymbolCharacters = HttpUtility.UrlDecode(queryString("symbolCharacters")).Split(","c)
        If Not queryString("textLength") Is Nothing Then Me.TextLength = CInt(HttpUtility.UrlDecode(queryString("textLength")))
        If Not queryString("textStyle") Is Nothing Then Me.TextStyle = [Enum].Parse(GetType(TextStyle), HttpUtility.UrlDecode(queryString("textStyle")))
        If Not queryString("textCase") Is Nothing Then Me.TextCase = [Enum].Parse(GetType(TextCase), HttpUtility.UrlDecode(queryString("textCase")))
        If Not queryString("textEffect") Is Nothing Then Me.TextEffect = [Enum].Parse(GetType(TextEffect), HttpUtility.UrlDecode(queryString("textEffect")))
        ' Setting Text stores it encrypted in the current store, and DrawForeground reads it back
        ' through the getter while drawing.
        If Not queryString("text") Is Nothing Then Me.Text = HttpUtility.UrlDecode(queryString("text"))
        If Not queryString("noiseFillStyle") Is Nothing Then Me.NoiseFillStyle = [Enum].Parse(GetType(FillStyle), HttpUtility.UrlDecode(queryString("noiseFillStyle")))
        If Not queryString("noiseGradientStyle") Is Nothing Then Me.NoiseGradientStyle = [Enum].Parse(GetType(GradientStyle), HttpUtility.UrlDecode(queryString("noiseGradientStyle")))
        If Not queryString("noiseHatchStyle") Is Nothing Then Me.NoiseHatchStyle = [Enum].Parse(GetType(HatchStyle), HttpUtility.UrlDecode(queryString("noiseHatchStyle")))
        If Not queryString("noiseColor") Is Nothing Then Me.NoiseColor = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("noiseColor"))))
        If Not queryString("noiseColor2") Is Nothing Then Me.NoiseColor2 = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("noiseColor2"))))
        If Not queryString("noiseLevel") Is Nothing Then Me.NoiseLevel = CInt(HttpUtility.UrlDecode(queryString("noiseLevel")))
        If Not queryString("imageBorderStyle") Is Nothing Then Me.ImageBorderStyle = [Enum].Parse(GetType(BorderStyle), HttpUtility.UrlDecode(queryString("imageBorderStyle")))
        If Not queryString("imageBorderWidth") Is Nothing Then Me.ImageBorderWidth = Unit.Pixel(CInt(HttpUtility.UrlDecode(queryString("imageBorderWidth"))))
        If Not queryString("imageBorderColor") Is Nothing Then Me.ImageBorderColor = Color.FromArgb(CInt(HttpUtility.UrlDecode(queryString("imageBorderColor"))))
    End Sub

    ''' <summary>
    ''' Sends the designer one OnComponentChanged per listed property, with the current value as the
    ''' new value and Nothing as the old one. Names are looked up ignoring case and must match real
    ''' properties, since a failed lookup leaves changedProperty as Nothing. Outside design mode it
    ''' does nothing.
    ''' </summary>
    Private Sub PropertiesChanged(ByVal propertyNames() As String)

        If IsDesignMode Then
            Dim i As Integer
            Dim controlProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me)
            Dim componentChangeService As IComponentChangeService = Me.Site.GetService(GetType(IComponentChangeService))
            For i = 0 To propertyNames.Length - 1
                Dim changedProperty As PropertyDescriptor = controlProperties.Find(propertyNames(i), True)

                componentChangeService.OnComponentChanged(Me, changedProperty, Nothing, changedProperty.GetValue(Me))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Partner of PropertiesChanged; calling it first lets the designer capture the old values
    ''' before they change. Names are looked up the same way.
    ''' </summary>
    Private Sub PropertiesChanging(ByVal propertyNames() As String)

        If IsDesignMode Then
            Dim i As Integer
            Dim controlProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me)
            Dim componentChangeService As IComponentChangeService = Me.Site.GetService(GetType(IComponentChangeService))

            For i = 0 To propertyNames.Length - 1
                componentChangeService.OnComponentChanging(Me, controlProperties.Find(propertyNames(i), True))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Restores every listed property to the value its field starts with, announcing the changes to
    ''' the designer before and after. Values go through the public setters, so Width = 250 and
    ''' Height = 50 become pixel units and pass validation. PersistenceMethod and RenderInDesignMode
    ''' are not touched. These values must match the field initialisers and the defaults tested in
    ''' BuildQueryString.
    ''' </summary>
    Private Sub ResetAllProperties()
        ' Inform the designer that these properties are changing
        Dim changingProperties As String() = New String() {"EncryptQueryString", "ImageFormat", "PixelFormat", "SmoothingMode", "AlternateText", "ImageProviderUrl", "Width", "Height", _
            "ImageAlign", "BackFillStyle", "BackGradientStyle", "BackHatchStyle", "BackColor", "BackColor2", _
            "ForeFillStyle", "ForeGradientStyle", "ForeHatchStyle", "ForeColor", "ForeColor2", "Fonts", "FontStyle", _
            "AlphaCharacters", "NumericCharacters", "SymbolCharacters", "TextLength", "TextStyle", "TextCase", "TextEffect", _
            "NoiseFillStyle", "NoiseGradientStyle", "NoiseHatchStyle", "NoiseColor", "NoiseColor2", "NoiseLevel", _
            "ImageBorderStyle", "ImageBorderColor", "ImageBorderWidth"}

        PropertiesChanging(changingProperties)

        EncryptQueryString = True

        ImageFormat = ImageFormat.Png
        PixelFormat = PixelFormat.Format32bppArgb
        SmoothingMode = SmoothingMode.AntiAlias

        AlternateText = "Protected by FormShield"
        ImageProviderUrl = String.Empty
        Width = 250
        Height = 50
        ImageAlign = ImageAlign.NotSet

        BackFillStyle = FillStyle.Solid
        BackGradientStyle = GradientStyle.Vertical
        BackHatchStyle = HatchStyle.LargeGrid
        BackColor = Color.White
        BackColor2 = Color.Empty

        ForeFillStyle = FillStyle.Solid
        ForeGradientStyle = GradientStyle.Vertical
        ForeHatchStyle = HatchStyle.LargeGrid
        ForeColor = Color.Black
        ForeColor2 = Color.Empty
        ' Assigns the shared default arrays themselves, not copies.
        Fonts = DefaultFonts
        FontStyle = FontStyle.Regular
        AlphaCharacters = DefaultAlphaCharacters
        NumericCharacters = DefaultNumericCharacters
        SymbolCharacters = DefaultSymbolCharacters
        TextLength = 6
        TextStyle = TextStyle.AlphaNumeric
        TextCase = TextCase.Upper
        TextEffect = TextEffect.None

        NoiseFillStyle = FillStyle.GradientHatch
        NoiseGradientStyle = GradientStyle.Vertical
        NoiseHatchStyle = HatchStyle.LargeGrid
        NoiseColor = Color.Green
        NoiseColor2 = Color.SteelBlue
        NoiseLevel = 50

        ImageBorderStyle = ixveNex.WebControls.BorderStyle.Solid
        ImageBorderWidth = 1
        ImageBorderColor = Color.Black

        ' Inform the designer that the properties have been changed
        PropertiesChanged(changingProperties)
    End Sub

    ''' <summary>
    ''' Reset and ShouldSerialize methods named after a property are found by reflection by the
    ''' designer for properties without a DefaultValue attribute, such as the array properties here;
    ''' they let it reset the value and decide whether to persist it.
    ''' </summary>
    Private Sub ResetAlphaCharacters()
        AlphaCharacters = DefaultAlphaCharacters
    End Sub

    Private Sub ResetFonts()
        Fonts = DefaultFonts
    End Sub

    Private Sub ResetNumericCharacters()
        NumericCharacters = DefaultNumericCharacters
    End Sub

    Private Sub ResetSymbolCharacters()
        SymbolCharacters = DefaultSymbolCharacters
    End Sub

    ''' <summary>
    ''' True when the array differs from its default in length, content or order; BuildQueryString
    ''' uses the same test to decide whether to send the array.
    ''' </summary>
    Private Function ShouldSerializeAlphaCharacters() As Boolean
        Return Not DoStringArraysMatch(AlphaCharacters, DefaultAlphaCharacters)
    End Function

    Private Function ShouldSerializeFonts() As Boolean
        Return Not DoStringArraysMatch(Fonts, DefaultFonts)
    End Function

    Private Function ShouldSerializeNumericCharacters() As Boolean
        Return Not DoStringArraysMatch(NumericCharacters, DefaultNumericCharacters)
    End Function

    Private Function ShouldSerializeSymbolCharacters() As Boolean
        Return Not DoStringArraysMatch(SymbolCharacters, DefaultSymbolCharacters)
    End Function

    ''' <summary>
    ''' Passing the Img tag makes WebControl render this control as an img element carrying the
    ''' attributes added in AddAttributesToRender.
    ''' </summary>
    Public Sub New()
        ' Set HTML Image tag
        MyBase.New(HtmlTextWriterTag.Img)
    End Sub

End Class
