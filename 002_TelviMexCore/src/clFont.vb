Imports System.Drawing
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports TelviMex.Basic

Public Class clFont
    Private Shared Pfad As String = ""

    ''' <summary>
    ''' Converts the font and color into the serializable form in PublicSettings and saves the
    ''' settings at once.
    ''' </summary>
    Public Shared Sub Save(ByVal f As Font, ByVal c As Color)
        PublicSettings.Instance.DefaultFont = TelviMex.Basic.DTO.Settings.SerializableFont.FromFont(f, c)
        PublicSettings.Instance.SaveSettings()
    End Sub
    ''' <summary>
    ''' Hands the color back through c, which stays as it was when no color name is stored. Returns
    ''' Nothing if anything throws, for example when the name is neither a known color nor valid
    ''' hex.
    ''' </summary>
    Public Shared Function Load(ByRef c As Color) As Font
        Try
            ' The color is kept by name: a known color's name, or the ARGB value in hex.
            Dim farbe = PublicSettings.Instance.DefaultFont.ColorName
            ' "Red" is a known name and gives Color.Red. "FF0000FF" is not, so it is parsed as hex
            ' and gives alpha 255, red 0, green 0 and blue 255.
            If farbe <> "" Then c = If(Color.FromName(farbe).IsKnownColor, Color.FromName(farbe), Color.FromArgb(Convert.ToInt32(farbe, 16)))
            Return PublicSettings.Instance.DefaultFont.FromSerializableFont
        Catch ex As Exception

        End Try


        Return Nothing
    End Function
    ''' <summary>
    ''' Only the family name and the size are applied; the stored color and style are not.
    ''' </summary>
    Public Shared Sub SetFontToRichEdit(ByVal rec As RichEditDocumentServer)

        rec.Document.DefaultCharacterProperties.FontName = PublicSettings.Instance.DefaultFont.FamilyName
        rec.Document.DefaultCharacterProperties.FontSize = PublicSettings.Instance.DefaultFont.Size
    End Sub


End Class
