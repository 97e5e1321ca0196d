''' <summary>
''' The example's check: a right answer is accepted, a wrong one gets a new picture.
''' </summary>
Public Class DefaultPage
    Inherits Page

    Protected Shield As FormShield
    Protected Result As Label

    Protected Sub Check_Click(ByVal sender As Object, ByVal e As EventArgs)
        If IsValid Then
            Result.Text = "Right: you typed the text in the picture."
        Else
            Shield.DrawNewText()
        End If
    End Sub
End Class
