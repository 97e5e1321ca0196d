''' <summary>
''' The control's own rules, called in-process as a page calls them.
''' </summary>
Public Class ControlTests

    Private Shared Function NewShield() As FormShield
        Return New FormShield With {.ID = "Shield"}
    End Function

    ''' <summary>
    ''' A small 24 bpp picture with a white background and nothing drawn over it.
    ''' </summary>
    Private Shared Function PlainShield() As FormShield
        ' With fore fill, noise fill and border off, only the background reaches the picture, so
        ' Colors reflects the back settings alone; 40 by 20 keeps Colors to 800 GetPixel calls.
        Return New FormShield With {.ID = "Shield", .Width = Unit.Pixel(40), .Height = Unit.Pixel(20), .PixelFormat = PixelFormat.Format24bppRgb, _
            .ForeFillStyle = FillStyle.None, .NoiseFillStyle = FillStyle.None, .ImageBorderStyle = BorderStyle.None}
    End Function

    ''' <summary>
    ''' Pixels are kept as ToArgb integers because Color equality also compares names: Color.Red and
    ''' a pixel read back with ARGB 255,255,0,0 are unequal as Color values yet give the same
    ''' integer.
    ''' </summary>
    Private Shared Function Colors(ByVal picture As Bitmap) As HashSet(Of Integer)
        Dim found As New HashSet(Of Integer)
        For x As Integer = 0 To picture.Width - 1
            For y As Integer = 0 To picture.Height - 1
                found.Add(picture.GetPixel(x, y).ToArgb())
            Next
        Next
        Return found
    End Function

    <Theory> _
    <InlineData(PresetStyle.Fire, "TextEffect", "EqualSpacingAngle")> _
    <InlineData(PresetStyle.Forest, "BackHatchStyle", "DottedGrid")> _
    <InlineData(PresetStyle.Sand, "ImageBorderStyle", "Dash")> _
    <InlineData(PresetStyle.Sea, "NoiseFillStyle", "None")> _
    <InlineData(PresetStyle.ChessBoard, "ForeHatchStyle", "LargeCheckerBoard")> _
    <InlineData(PresetStyle.Default, "TextEffect", "None")> _
    Public Sub PresetsResetTheLookAndApplyTheirOwn(ByVal preset As PresetStyle, ByVal name As String, ByVal value As String)
        Dim shield As FormShield = NewShield()
        ' TextLength and ImageFormat are moved off 6 and Png first, so the next two assertions
        ' pass only if setting Preset puts them back.
        shield.TextLength = 9
        shield.ImageFormat = ImageFormat.Gif
        shield.Preset = preset
        Assert.Equal(6, shield.TextLength)
        Assert.Equal(ImageFormat.Png, shield.ImageFormat)
        ' CallByName reads the property named in the row at run time, and ToString gives the enum
        ' member's name, so the row's "Dash" is compared with BorderStyle.Dash.
        Assert.Equal(value, CallByName(shield, name, CallType.Get).ToString())
        shield.DrawNewText()
        Assert.Equal(New Size(250, 50), shield.GenerateImage().Size)
    End Sub

    <Fact> _
    Public Sub TextFollowsLengthStyleCaseAndCharacterSets()
        Dim shield As FormShield = NewShield()
        shield.DrawNewText()
        ' With only the ID set, the default alphabet leaves out I, L, O, S, U, V, Z and the digit
        ' 0, and the length is six.
        Assert.Matches("^[ABCDEFGHJKMNPQRTWXY1-9]{6}$", shield.Text)

        shield.TextLength = 40
        shield.TextStyle = TextStyle.Numeric
        shield.NumericCharacters = New String() {"7"}
        shield.DrawNewText()
        ' One numeric character over 40 positions allows only forty sevens, so length and set are
        ' both checked exactly.
        Assert.Equal(New String("7"c, 40), shield.Text)

        shield.TextStyle = TextStyle.AlphaSymbols
        shield.AlphaCharacters = New String() {"q"}
        shield.SymbolCharacters = New String() {"#"}
        shield.DrawNewText()
        ' The lower-case q comes back as Q under the default case, and the two Contains checks
        ' need both sets to appear among the 40 characters.
        Assert.Matches("^[Q#]+$", shield.Text)
        Assert.Contains("Q", shield.Text)
        Assert.Contains("#", shield.Text)

        shield.TextStyle = TextStyle.Alpha
        shield.TextCase = TextCase.Lower
        shield.DrawNewText()
        Assert.Equal(New String("q"c, 40), shield.Text)

        ' Lower gave forty q's from Alpha alone; Mixed must show both cases somewhere in the 40.
        shield.TextCase = TextCase.Mixed
        shield.DrawNewText()
        Assert.Contains("q", shield.Text)
        Assert.Contains("Q", shield.Text)
    End Sub

    <Fact> _
    Public Sub RandomChoicesPickRealValues()
        Dim shield As New FormShield With {.ID = "Shield", .TextStyle = TextStyle.Random, .TextCase = TextCase.Random, _
            .TextEffect = TextEffect.Random, .FontStyle = FontStyle.Random, .ImageBorderStyle = BorderStyle.Random, _
            .BackFillStyle = FillStyle.Random, .BackGradientStyle = GradientStyle.Random, .BackHatchStyle = HatchStyle.Random, _
            .ForeFillStyle = FillStyle.Random, .ForeGradientStyle = GradientStyle.Random, .ForeHatchStyle = HatchStyle.Random, _
            .NoiseFillStyle = FillStyle.Random, .NoiseGradientStyle = GradientStyle.Random, .NoiseHatchStyle = HatchStyle.Random}
        ' Forty rounds let each Random setting resolve many times; any text off the pattern or any
        ' GenerateImage that throws fails the test.
        For i As Integer = 1 To 40
            shield.DrawNewText()
            ' Upper-casing lets a random TextCase pass, and the symbols are admitted because a
            ' random TextStyle may draw them.
            Assert.Matches("^[ABCDEFGHJKMNPQRTWXY1-9!%&*=@#?]{6}$", shield.Text.ToUpperInvariant())
            shield.GenerateImage()
        Next
    End Sub

    <Fact> _
    Public Sub RefusesBadSettings()
        Dim shield As FormShield = NewShield()
        ' The values tried sit just past the edges, 0 or -1 below and 1001 above, and non-pixel
        ' units are refused; 20 and 40 pixels pass in other tests.
        Assert.Throws(Of ArgumentException)(Sub() shield.Width = Unit.Percentage(50))
        Assert.Throws(Of ArgumentException)(Sub() shield.Width = Unit.Pixel(0))
        Assert.Throws(Of ArgumentException)(Sub() shield.Width = Unit.Pixel(1001))
        Assert.Throws(Of ArgumentException)(Sub() shield.Height = Unit.Point(20))
        Assert.Throws(Of ArgumentException)(Sub() shield.Height = Unit.Pixel(-1))
        Assert.Throws(Of ArgumentException)(Sub() shield.Height = Unit.Pixel(1001))
        Assert.Throws(Of ArgumentException)(Sub() shield.ImageBorderWidth = Unit.Percentage(10))
        Assert.Throws(Of ArgumentException)(Sub() shield.ImageBorderWidth = Unit.Pixel(0))
        ' Empty arrays are refused for fonts and every character set, and zero for TextLength and
        ' NoiseLevel.
        Assert.Throws(Of ArgumentException)(Sub() shield.Fonts = New String() {})
        Assert.Throws(Of ArgumentException)(Sub() shield.AlphaCharacters = New String() {})
        Assert.Throws(Of ArgumentException)(Sub() shield.NumericCharacters = New String() {})
        Assert.Throws(Of ArgumentException)(Sub() shield.SymbolCharacters = New String() {})
        Assert.Throws(Of ArgumentException)(Sub() shield.TextLength = 0)
        Assert.Throws(Of ArgumentException)(Sub() shield.NoiseLevel = 0)
    End Sub

    <Fact> _
    Public Sub FillsTheBackground()
        Dim shield As FormShield = PlainShield()
        shield.BackColor = Color.Red
        Dim picture As Bitmap = shield.GenerateImage()
        Assert.Equal(Imaging.PixelFormat.Format24bppRgb, picture.PixelFormat)
        ' The one-element array is compared with the HashSet as a sequence, so red must be the
        ' only colour in all 800 pixels.
        Assert.Equal({Color.Red.ToArgb()}, Colors(picture))

        shield.BackFillStyle = FillStyle.Gradient
        shield.BackColor = Color.White
        shield.BackColor2 = Color.Black
        picture = shield.GenerateImage()
        ' Column 20 is the middle; row 1 brighter than row 18 shows the gradient runs downward
        ' from BackColor, white, to BackColor2, black.
        Assert.True(picture.GetPixel(20, 1).GetBrightness() > picture.GetPixel(20, 18).GetBrightness())

        shield.BackFillStyle = FillStyle.Hatch
        shield.BackHatchStyle = HatchStyle.Vertical
        ' A HashSet has no fixed order, so it is sorted by -c: White's ARGB is -1 and Black's is
        ' -16777216, giving keys 1 and 16777216, White first.
        Assert.Equal({Color.White.ToArgb(), Color.Black.ToArgb()}, Colors(shield.GenerateImage()).OrderBy(Function(c) -c))
    End Sub

    <Fact> _
    Public Sub DrawsTheBorder()
        Dim shield As New FormShield With {.ID = "Shield", .Width = Unit.Pixel(40), .Height = Unit.Pixel(20), _
            .ForeFillStyle = FillStyle.None, .NoiseFillStyle = FillStyle.None, .ImageBorderColor = Color.Blue}
        Dim picture As Bitmap = shield.GenerateImage()
        ' Only the colour is set, so a blue top row and corner with (1,1) still white show the
        ' default border is one pixel wide.
        For x As Integer = 0 To 39
            Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(x, 0).ToArgb())
        Next
        Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(39, 19).ToArgb())
        Assert.Equal(Color.White.ToArgb(), picture.GetPixel(1, 1).ToArgb())

        shield.ImageBorderWidth = Unit.Pixel(4)
        picture = shield.GenerateImage()
        ' At 4 pixels, offsets 0 to 3 from each edge are blue: (3,3), and (36,16), which is 40-4
        ' by 20-4, while (5,5) lies inside.
        Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(3, 3).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(36, 16).ToArgb())
        Assert.Equal(Color.White.ToArgb(), picture.GetPixel(5, 5).ToArgb())
    End Sub

    <Fact> _
    Public Sub DrawsTheTextAndTheNoise()
        Dim shield As FormShield = PlainShield()
        shield.ForeFillStyle = FillStyle.Solid
        shield.DrawNewText()
        ' Border and noise are off, so black can only come from the text, the default fore colour
        ' under Solid fill.
        Assert.Contains(Color.Black.ToArgb(), Colors(shield.GenerateImage()))
        shield.TextEffect = TextEffect.VariableSpacing
        Assert.Contains(Color.Black.ToArgb(), Colors(shield.GenerateImage()))

        shield.ForeFillStyle = FillStyle.None
        ' NoiseLevel 1 is the lowest value tried that is not refused; with fore fill off, noise is
        ' the only source of red.
        shield.NoiseLevel = 1
        shield.NoiseFillStyle = FillStyle.Solid
        shield.NoiseColor = Color.Red
        Assert.Contains(Color.Red.ToArgb(), Colors(shield.GenerateImage()))
    End Sub
End Class
