Imports System.ComponentModel.Design
Imports System.Windows.Forms

Namespace Design

    ''' <summary>
    ''' Provides a designer for the FormShield control.
    ''' </summary>
    Public NotInheritable Class FormShieldDesigner
        Inherits System.Web.UI.Design.ControlDesigner

        ''' <summary>
        ''' Set once the About verb has been added, so later reads of Verbs do not add it again.
        ''' </summary>
        Private _addedVerbs As Boolean

        ''' <summary>
        ''' Gets the design-time verbs supported by the component associated with the designer.
        ''' </summary>
        Public Overrides ReadOnly Property Verbs() As DesignerVerbCollection
            Get
                Dim v As DesignerVerbCollection = MyBase.Verbs
                ' Each read of Verbs passes through here, and only the first one adds the verb.
                If Not _addedVerbs Then
                    v.Add(New DesignerVerb("About FormShield", _
                                               New EventHandler(AddressOf OnAboutFormShieldClicked)))
                    _addedVerbs = True
                End If
                Return v
            End Get
        End Property

        ''' <summary>
        ''' Returns the HTML that represents the control at design time.
        ''' </summary>
        Public Overrides Function GetDesignTimeHtml() As String
            Dim shield As FormShield = Me.Component

            ' With no FormShield to read, the empty placeholder is shown instead of rendering.
            If shield Is Nothing Then
                Return GetEmptyDesignTimeHtml()
            End If

            ' Only renders the real control when RenderInDesignMode is True; otherwise a
            ' placeholder names the reason.
            If shield.RenderInDesignMode Then
                Return MyBase.GetDesignTimeHtml()
            Else
                Return MyBase.CreatePlaceHolderDesignTimeHtml("RenderInDesignMode is False.")
            End If
        End Function

        ''' <summary>
        ''' Provides the HTML to display in the designer when the control is not visible.
        ''' </summary>
        Protected Overrides Function GetEmptyDesignTimeHtml() As String
            Return MyBase.CreatePlaceHolderDesignTimeHtml()
        End Function

        ''' <summary>
        ''' Returns the HTML markup that represents an error message to display if the control cannot render itself at design time.
        ''' </summary>
        Protected Overrides Function GetErrorDesignTimeHtml(ByVal ex As System.Exception) As String
            Dim errHtml As String = "<span style=""color:#FF0000;font-weight:bold;"">An error occurred whilst rendering.</span><br><br>"
            ' The full exception text, including its stack trace, goes into the placeholder after
            ' the red heading.
            errHtml &= ex.ToString()

            Return Me.CreatePlaceHolderDesignTimeHtml(errHtml)
        End Function

#Region " Verb Handlers "

        ''' <summary>
        ''' Displays the about box for FormShield.
        ''' </summary>
        Private Sub OnAboutFormShieldClicked(ByVal sender As Object, ByVal e As EventArgs)
            Dim sb As New System.Text.StringBuilder
            Dim an As System.Reflection.AssemblyName = _
                        System.Reflection.Assembly.GetExecutingAssembly.GetName
            sb.Append("FormShield v" & _
                      an.Version.Major & "." & _
                      an.Version.Minor & "." & _
                      an.Version.Build & " (" & _
                      an.Version.Revision & ")" & vbNewLine)

            sb.Append(CType(System.Attribute.GetCustomAttribute(Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyCopyrightAttribute)), System.Reflection.AssemblyCopyrightAttribute).Copyright & _
                      " " & CType(System.Attribute.GetCustomAttribute(Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyTrademarkAttribute)), System.Reflection.AssemblyTrademarkAttribute).Trademark & vbNewLine & vbNewLine)

            sb.Append("E-Mail: support@vendor.example" & vbNewLine)
            sb.Append("Web Site: http://www.vendor.example/")

            an = Nothing

            ' The box is modal, so the designer waits until OK is pressed.
            MessageBox.Show(sb.ToString, _
                            "About FormShield", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
        End Sub

#End Region

    End Class

End Namespace
