''' <summary>
''' Design time: FormShield sited by the designer host's stand-in (stubs/DesignSite.vb).
''' </summary>
Public Class DesignTests

    <Fact> _
    Public Sub SitedInDesignModeRendersAFreshPreview()
        Dim shield As New FormShield With {.ID = "Shield", .TextLength = 4}
        shield.Site = New DesignSite(shield, "http://localhost/Design.aspx")
        Dim html As New IO.StringWriter
        shield.RenderControl(New Web.UI.HtmlTextWriter(html))
        ' The src is built from the site's DocumentUrl and carries a text of exactly four word
        ' characters, matching TextLength.
        Assert.Matches("src=""http://localhost/Design.aspx\?__formShieldID=Shield&textLength=4&text=\w{4}""", html.ToString())
        ' Three reads of Text must not all agree, so in design mode each read yields a new text.
        Assert.True(New HashSet(Of String) From {shield.Text, shield.Text, shield.Text}.Count > 1)
    End Sub

    <Fact> _
    Public Sub PresetTellsTheChangeServiceWhatChanged()
        Dim shield As New FormShield With {.ID = "Shield"}
        Dim site As New DesignSite(shield, "http://localhost/Design.aspx")
        Dim changing As New List(Of String)
        Dim changed As New Dictionary(Of String, Object)
        AddHandler site.ComponentChanging, Sub(sender, e) changing.Add(e.Member.Name)
        ' Changed keeps only the last NewValue for each member name.
        AddHandler site.ComponentChanged, Sub(sender, e) changed(e.Member.Name) = e.NewValue
        shield.Site = site
        ' Setting Preset on a sited shield reports the properties it sets, Width among them,
        ' through the site's change service; Sand gives a dashed border and a Khaki background.
        shield.Preset = PresetStyle.Sand
        Assert.Contains("ImageBorderStyle", changing)
        Assert.Contains("Width", changing)
        Assert.Equal(BorderStyle.Dash, changed("ImageBorderStyle"))
        Assert.Equal(Color.Khaki, changed("BackColor"))
    End Sub

    <Fact> _
    Public Sub ToolboxBitmapAndAboutBoxDataAreThere()
        ' The toolbox image is an embedded resource named FormShield.bmp in FormShield's assembly
        ' and must be 16 by 16.
        Dim bitmap As Drawing.Image = New ToolboxBitmapAttribute(GetType(FormShield), "FormShield.bmp").GetImage(GetType(FormShield))
        Assert.Equal(New Size(16, 16), bitmap.Size)
        Dim library As Reflection.Assembly = GetType(FormShield).Assembly
        Assert.NotEmpty(CType(Attribute.GetCustomAttribute(library, GetType(Reflection.AssemblyCopyrightAttribute)), Reflection.AssemblyCopyrightAttribute).Copyright)
        Assert.NotEmpty(CType(Attribute.GetCustomAttribute(library, GetType(Reflection.AssemblyTrademarkAttribute)), Reflection.AssemblyTrademarkAttribute).Trademark)
        Assert.Equal(New Version(1, 0, 0, 0), library.GetName().Version)
    End Sub
End Class
