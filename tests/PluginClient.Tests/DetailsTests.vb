Imports BELREDOR.Plugin
Imports Xunit

Public Class DetailsTests
    <Fact>
    Public Sub RaiseEvent_Save_RaisesSaveOnlyWhenTheValidatorsPass()
        Using d As New Details()
            Dim saved As Integer = 0
            Dim valid As Boolean = False
            AddHandler d.Save, Sub(s, e) saved += 1
            AddHandler d.Validator, Sub(s, a) a.IsValid = valid

            d.RaiseEvent_Save(d, EventArgs.Empty)
            Assert.Equal(0, saved)
            valid = True
            d.RaiseEvent_Save(d, EventArgs.Empty)
            Assert.Equal(1, saved)
        End Using
    End Sub

    <Fact>
    Public Sub CanCloseTab_PassesShowAlertAndReturnsTheValidatorsAnswer()
        Using d As New Details()
            Dim alert As Boolean = False
            AddHandler d.CloseTabValidator, Sub(a)
                                               alert = a.ShowAlert
                                               a.IsValid = False
                                           End Sub
            Assert.False(d.CanCloseTab(True))
            Assert.True(alert)
        End Using
    End Sub
End Class
