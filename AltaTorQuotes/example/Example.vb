Imports System.Web
Imports AltaTor.Quotes.Data

''' <summary>
''' Prints a quote from the default quote file, or from the file named on the command line, and
''' writes a signature with it under the signatures folder.
''' </summary>
Module Example

    Private Const CSignatureName As String = "example"

    Sub Main(ByVal Args() As String)
        Dim Settings As New Support.Settings
        Dim Quotes As New Data.Quotes
        Dim Signature As New Data.Signature
        Dim Quote As String

        If Args.Length > 0 Then
            Quote = Quotes.Read(Args(0))
        Else
            Quote = Quotes.Read(Settings.Read("QuoteFile"))
        End If
        Console.WriteLine(Quote)

        Signature.Add(Signature.DefaultDirectory & "\" & CSignatureName, _
                      "<FONT face=tahoma size=2>" & HttpUtility.HtmlEncode(Signature.CInsertQuoteTag) & "</FONT>", _
                      Signature.CInsertQuoteTag, Quote)
        For Each SignatureType As Signature.eSignatureType In [Enum].GetValues(GetType(Signature.eSignatureType))
            Console.WriteLine(Signature.File(SignatureType, CSignatureName))
        Next
    End Sub

End Module
