Imports System.Reflection
Imports Xunit
Imports xtrasms

<Collection("portal")>
Public Class FrmMainTests

    Private Shared Function GetNumbers(ByVal form As frmMain, ByVal text As String) As String()
        Return DirectCast(GetType(frmMain).GetMethod("GetNumbers", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {text}), String())
    End Function

    <Fact>
    Public Sub GetNumbersSplitsTheToFieldIntoNumbers()
        Using form As New frmMain
            Assert.Equal({"+4917123", "(0)"}, GetNumbers(form, "+49 171 23; Bob (0)"))
            Assert.Empty(GetNumbers(form, "Bob; Alice (*)"))
        End Using
    End Sub

End Class
