Imports System.Reflection
Imports DevExpress.XtraEditors

''' <summary>
''' The member picker that adds people to a group or to the conversation list.
''' </summary>
Public Class FrmUyeSecimiTests

    Private Shared Function Ac(enAzBirSecimGerekli As Boolean) As FrmUyeSecimi
        Dim profiller As New List(Of KullaniciProfilBilgisi) From {
            New KullaniciProfilBilgisi With {.Code = "veli", .DisplayName = "Veli"},
            New KullaniciProfilBilgisi With {.Code = " ", .DisplayName = "Boş"},
            New KullaniciProfilBilgisi With {.Code = "ali", .DisplayName = "Ali"}}
        Return New FrmUyeSecimi(profiller, "Üye seçimi", "Ekle", enAzBirSecimGerekli)
    End Function

    Private Shared Sub Onayla(form As FrmUyeSecimi)
        GetType(FrmUyeSecimi).GetMethod("ButtonIslem_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {Nothing, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub Onay_ReturnsTheCheckedCodesOfTheListSortedByName()
        Using form = Ac(True)
            Dim liste = CType(GetType(FrmUyeSecimi).GetField("checkedUyeler", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), CheckedListBoxControl)
            ' Blank codes are left out, so "Ali" is first and "Veli" second.
            Assert.Equal(2, liste.Items.Count)
            ' A check posts the count update to the window, as in the open dialog.
            Dim pencere = form.Handle
            liste.SetItemChecked(1, True)

            Onayla(form)

            Assert.Equal(DialogResult.OK, form.DialogResult)
            Assert.Equal({"veli"}, form.SeciliUyeler)
        End Using
    End Sub

    <Fact>
    Public Sub Onay_WithoutRequiredSelectionConfirmsAnEmptyChoice()
        Using form = Ac(False)
            Onayla(form)

            Assert.Equal(DialogResult.OK, form.DialogResult)
            Assert.Empty(form.SeciliUyeler)
        End Using
    End Sub
End Class
