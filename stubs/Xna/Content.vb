' Stand-in for the XNA Framework's Microsoft.Xna.Framework.Content namespace (XNA is not to be had
' here). Fonts are read straight from their .spritefont description, not from compiled .xnb files.
Imports System.Xml.Linq

Namespace Microsoft.Xna.Framework.Content

    Public Class ContentManager
        Public Property RootDirectory As String = ""

        ''' <summary>
        ''' Reads RootDirectory\name.spritefont (FontName, Size, Style) and makes the font from it.
        ''' </summary>
        Public Function Load(Of T)(assetName As String) As T
            Dim doc As XDocument = XDocument.Load(IO.Path.Combine(RootDirectory, assetName & ".spritefont"))
            Dim style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
            For Each s As String In doc.Descendants("Style").First().Value.Split(","c)
                style = style Or CType([Enum].Parse(GetType(System.Drawing.FontStyle), s.Trim()), System.Drawing.FontStyle)
            Next
            Dim font As New Graphics.SpriteFont(doc.Descendants("FontName").First().Value.Trim(),
                                                Single.Parse(doc.Descendants("Size").First().Value, Globalization.CultureInfo.InvariantCulture), style)
            Return CType(CObj(font), T)
        End Function
    End Class

End Namespace
