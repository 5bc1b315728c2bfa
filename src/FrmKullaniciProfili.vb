' Shows a user's profile card and, when allowed, lets the user pick a new profile photo. The
' constructor fills the labels from a profile object, using fallback text for blank fields. It
' then decodes the stored photo bytes, or draws an initials avatar when there is no photo or it
' can't be decoded. The photo handler checks the file's size and format, swaps the displayed
' image, and exposes the raw file bytes through SelectedPhoto and PhotoChanged so the caller can
' read them after the form closes.
Imports System.IO
Imports DevExpress.XtraEditors

Public Class FrmKullaniciProfili
    Inherits XtraForm

    ''' <summary>
    ''' Holds the exact bytes read from the chosen file, not a re-encoded image, and stays Nothing
    ''' until a pick succeeds.
    ''' </summary>
    Private _SelectedPhoto As Byte()

    Public Property SelectedPhoto As Byte()
        Get
            Return _SelectedPhoto
        End Get
        Private Set(value As Byte())
            _SelectedPhoto = value
        End Set
    End Property

    ''' <summary>
    ''' Set only after the chosen file has been both read and decoded, so a caller should check it
    ''' before using SelectedPhoto.
    ''' </summary>
    Private _PhotoChanged As Boolean

    Public Property PhotoChanged As Boolean
        Get
            Return _PhotoChanged
        End Get
        Private Set(value As Boolean)
            _PhotoChanged = value
        End Set
    End Property

    Public Sub New()
        ' Uses a placeholder profile and keeps the photo button hidden.
        Me.New(New KullaniciProfilBilgisi() With {.Code = "KULLANICI", .DisplayName = "Kullanıcı Profili"}, False)
    End Sub

    Friend Sub New(ByVal profile As KullaniciProfilBilgisi)
        Me.New(profile, False)
    End Sub

    Friend Sub New(ByVal profile As KullaniciProfilBilgisi, ByVal canChangePhoto As Boolean)
        InitializeComponent()
        ArayuzTemasi.Apply(Me)

        ' A Nothing profile becomes an empty one, so the field reads below don't fail.
        profile = If(profile, New KullaniciProfilBilgisi())

        ' A blank name falls back to the code, and this text also feeds the initials avatar.
        labelAd.Text = If(String.IsNullOrWhiteSpace(profile.DisplayName), profile.Code, profile.DisplayName)
        ' Only Nothing is replaced by "-", so an empty code shows an empty suffix.
        labelKod.Text = "Kullanıcı kodu  ·  " & If(profile.Code, "-")
        labelGorev.Text = If(String.IsNullOrWhiteSpace(profile.Department), "Obredex Tech çalışanı", profile.Department)
        valueDepartman.Text = If(String.IsNullOrWhiteSpace(profile.Department), "Belirtilmemiş", profile.Department)
        valueEposta.Text = If(String.IsNullOrWhiteSpace(profile.Email), "Belirtilmemiş", profile.Email)
        valueGorev.Text = If(String.IsNullOrWhiteSpace(profile.JobTitle), "Görev bilgisi belirtilmemiş.", profile.JobTitle)
        buttonFotoDegistir.Visible = canChangePhoto

        If profile.HasPhoto Then
            Try
                Using stream As New IO.MemoryStream(profile.Photo)
                    Using image As Drawing.Image = Drawing.Image.FromStream(stream)
                        ' Copying into a new Bitmap detaches the image from the stream, because a
                        ' GDI+ image loaded from a stream needs that stream kept open; both can
                        ' then be disposed.
                        picturePhoto.Image = New Drawing.Bitmap(image)
                    End Using
                End Using
            Catch
                ' Corrupt or non-image bytes fall back to the avatar instead of failing the form.
                picturePhoto.Image = CreateInitialsAvatar(labelAd.Text, picturePhoto.Width, picturePhoto.Height)
            End Try
        Else
            picturePhoto.Image = CreateInitialsAvatar(labelAd.Text, picturePhoto.Width, picturePhoto.Height)
        End If
    End Sub

    Private Shared Function CreateInitialsAvatar(ByVal displayName As String, ByVal width As Integer, ByVal height As Integer) As Drawing.Image
        ' "Ayşe Nur Kaya" splits into three parts and gives "AK", a single word gives one letter,
        ' and a blank name gives "T".
        Dim parts = (If(displayName, String.Empty)).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim initials As String = If(parts.Length = 0, "T", parts(0).Substring(0, 1))
        If parts.Length > 1 Then
            initials &= parts(parts.Length - 1).Substring(0, 1)
        End If
        initials = initials.ToUpperInvariant()

        ' Math.Max stops a zero-sized control from requesting an invalid bitmap.
        Dim bitmap As New Drawing.Bitmap(Math.Max(1, width), Math.Max(1, height))
        Using graphic = Drawing.Graphics.FromImage(bitmap)
            graphic.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
            graphic.Clear(Drawing.Color.Transparent)
            Using brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(37, 99, 235))
                ' The circle is inset by one pixel so its antialiased edge isn't clipped.
                graphic.FillEllipse(brush, 1, 1, bitmap.Width - 2, bitmap.Height - 2)
            End Using
            ' The font height is 28% of the bitmap height, with a minimum of 14 pixels, so a
            ' 120-pixel box gives 33.6 pixels.
            Using font As New Drawing.Font("Segoe UI", Math.Max(14, bitmap.Height * 0.28F), Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Pixel),
                  textBrush As New Drawing.SolidBrush(Drawing.Color.White),
                  format As New Drawing.StringFormat() With {
                    .Alignment = Drawing.StringAlignment.Center,
                    .LineAlignment = Drawing.StringAlignment.Center
                }
                graphic.DrawString(initials, font, textBrush, New Drawing.RectangleF(0, 0, bitmap.Width, bitmap.Height), format)
            End Using
        End Using
        ' The bitmap is not disposed here because it becomes the picture box's image.
        Return bitmap
    End Function

    Private Sub buttonFotoDegistir_Click(sender As Object, e As EventArgs)
        Using dialog As New XtraOpenFileDialog()
            dialog.Title = "Profil fotoğrafınızı seçin"
            dialog.Filter = "Görsel dosyaları|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim file As New IO.FileInfo(dialog.FileName)
            ' Empty files and files over 5,242,880 bytes are rejected before reading.
            If file.Length <= 0 OrElse file.Length > 5 * 1024 * 1024 Then
                XtraMessageBox.Show("Profil fotoğrafı en fazla 5 MB olabilir.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            Try
                Dim photo = IO.File.ReadAllBytes(file.FullName)
                Using stream As New IO.MemoryStream(photo)
                    Using image As Drawing.Image = Drawing.Image.FromStream(stream)
                        ' The old image is disposed only after the new one is assigned, so the box
                        ' never holds a disposed image.
                        Dim oldImage = picturePhoto.Image
                        picturePhoto.Image = New Drawing.Bitmap(image)
                        If oldImage IsNot Nothing Then
                            oldImage.Dispose()
                        End If
                    End Using
                End Using
                ' These are set only after decoding succeeds, so a failed pick keeps the earlier
                ' selection.
                SelectedPhoto = photo
                PhotoChanged = True
                buttonFotoDegistir.Text = "Fotoğraf seçildi"
            Catch
                XtraMessageBox.Show("Seçilen dosya geçerli bir görsel değil.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End Using
    End Sub

    Private Sub buttonKapat_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
End Class
