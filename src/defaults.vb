Imports System.Web
Imports System.Web.UI

Public MustInherit Class FormShieldImageProvider
	Inherits Page


	Protected Overrides Sub OnInit(ByVal e As EventArgs)
		MyBase.OnInit(e)
		' Site is Nothing outside the designer, so the control is added at run time, and only
		' when the query string has __formShieldID.
		If (Site Is Nothing) OrElse (Not Site.DesignMode) Then
			If Not HttpContext.Current Is Nothing Then
				If Not HttpContext.Current.Request.QueryString("__formShieldID") Is Nothing Then
					' Add instant renderer to page
					' this shouldn't render anything but when asked the renderer for requested
					' __formShieldID will render image using textbox.Render
					Controls.Add(New FormShield)
				End If
			End If
		End If
	End Sub
End Class


' These enumerations are values only and not styles
' Each value in each enumeration should be 
' clearly distingusihed from all other values.

''' <summary>
''' Represents the border style to use when rendering the image's border
''' </summary>
Public Enum BorderStyle
	None
	Random
	Solid
	Dash
	Dot
	DashDot
	DashDotDot
End Enum

''' <summary>
''' Represents the fill method to use when filling the background of the image
''' </summary>
Public Enum FillStyle
	None
	Random
	Solid
	Gradient
	Hatch
	SolidHatch
	GradientHatch
End Enum

''' <summary>
''' Represents the font style to use when drawing the text
''' </summary>
Public Enum FontStyle
	Random = -1
	Regular
	Bold
	Italic
	Underline
	Strikeout
End Enum

''' <summary>
''' Represents the direction to use when filling the image with a gradient
''' </summary>
Public Enum GradientStyle
	''' <summary>
	''' Because Random is -1, the values after it count from zero, so Horizontal is 0.
	''' </summary>
	Random = -1
	Horizontal
	Vertical
	ForwardDiagonal
	BackwardDiagonal
End Enum

''' <summary>
''' Represents the pattern to use when filling with a hatch
''' </summary>
Public Enum HatchStyle
	Random = -1
	Horizontal
	Vertical
	ForwardDiagonal
	BackwardDiagonal
	LargeGrid
	DiagonalCross
	Percent05
	Percent10
	Percent20
	Percent25
	Percent30
	Percent40
	Percent50
	Percent60
	Percent70
	Percent75
	Percent80
	Percent90
	LightDownwardDiagonal
	LightUpwardDiagonal
	DarkDownwardDiagonal
	DarkUpwardDiagonal
	WideDownwardDiagonal
	WideUpwardDiagonal
	LightVertical
	LightHorizontal
	NarrowVertical
	NarrowHorizontal
	DarkVertical
	DarkHorizontal
	DashedDownwardDiagonal
	DashedUpwardDiagonal
	DashedHorizontal
	DashedVertical
	SmallConfetti
	LargeConfetti
	ZigZag
	Wave
	DiagonalBrick
	HorizontalBrick
	Weave
	Plaid
	Divot
	DottedGrid
	DottedDiamond
	Shingle
	Trellis
	Sphere
	SmallGrid
	SmallCheckerBoard
	LargeCheckerBoard
	OutlinedDiamond
	SolidDiamond
End Enum

''' <summary>
''' Represents the file format of the rendered image
''' </summary>
Public Enum ImageFormat
	Bmp
	Gif
	Jpeg
	Png
	Tiff
End Enum

''' <summary>
''' Represents where the image's value is kept between requests
''' </summary>
Public Enum PersistenceMethod
	ViewState
       SessionState
       FormField
End Enum

''' <summary>
''' Represents the pixel format of the rendered image
''' </summary>
Public Enum PixelFormat
	''' <summary>
	''' These values count from 0 and do not match the System.Drawing.Imaging.PixelFormat
	''' numbers.
	''' </summary>
	Format16bppRgb555
	Format16bppRgb565
	Format24bppRgb
	Format32bppArgb
	Format32bppPArgb
	Format32bppRgb
	Format48bppRgb
	Format64bppArgb
	Format64bppPArgb
End Enum

''' <summary>
''' Represents a predefined look for the image
''' </summary>
Public Enum PresetStyle
	NotSet
	[Default]
	Fire
	Forest
	Sand
	Sea
	ChessBoard
End Enum

''' <summary>
''' Represents the mode to use when smoothing the image
''' </summary>
Public Enum SmoothingMode
	None
	[Default]
	AntiAlias
	HighQuality
	HighSpeed
End Enum

Public Enum TextCase
	Random = -1
	Lower
	Mixed
	Upper
End Enum

''' <summary>
''' Represents the effects used when rendering text onto the image
''' </summary>
Public Enum TextEffect
	''' <summary>
	''' Random = 1 has its own bit below Font = 2, so no combination includes it. No combination
	''' below pairs EqualSpacing with VariableSpacing.
	''' </summary>
	None = 0
	Random = 1

	Font = 2
	EqualSpacing = 4
	Angle = 16
	Warp = 32
	VariableSpacing = 8

	''' <summary>
	''' Combinations are bitwise ORs, such as FontVariableSpacingAngle = 2 Or 8 Or 16 = 26. The
	''' enum has no Flags attribute, so each combination is named.
	''' </summary>
	FontEqualSpacing = Font Or EqualSpacing
	FontVariableSpacing = Font Or VariableSpacing

	FontAngle = Font Or Angle
	EqualSpacingAngle = EqualSpacing Or Angle
	FontEqualSpacingAngle = Font Or EqualSpacing Or Angle
	VariableSpacingAngle = VariableSpacing Or Angle
	FontVariableSpacingAngle = Font Or VariableSpacing Or Angle

	FontWarp = Font Or Warp
	EqualSpacingWarp = EqualSpacing Or Warp
	FontEqualSpacingWarp = Font Or EqualSpacing Or Warp
	VariableSpacingWarp = VariableSpacing Or Warp
	FontVariableSpacingWarp = Font Or VariableSpacing Or Warp

	AngleWarp = Angle Or Warp
	FontAngleWarp = Font Or Angle Or Warp
	EqualSpacingAngleWarp = EqualSpacing Or Angle Or Warp
	FontEqualSpacingAngleWarp = Font Or EqualSpacing Or Angle Or Warp
	VariableSpacingAngleWarp = VariableSpacing Or Angle Or Warp
	FontVariableSpacingAngleWarp = Font Or VariableSpacing Or Angle Or Warp
End Enum

''' <summary>
''' Represents the text used when rendering text onto the image
''' </summary>
Public Enum TextStyle
	Random = -1
	''' <summary>
	''' Alpha, Numeric and Symbols are single bits and the rest are their sums, such as
	''' AlphaSymbols = 1 + 4 = 5.
	''' </summary>
	Alpha = 1
	Numeric = 2
	AlphaNumeric = 3
	Symbols = 4
	AlphaSymbols = 5
	NumericSymbols = 6
	AlphaNumericSymbols = 7
End Enum
