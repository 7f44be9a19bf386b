Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Global.Utils
    Public Class Base64
        ' Decodes a Base64 field of the command XML into its UTF-8 text.
        Public Shared Function Decoder(ByVal text As String) As String
            ' Trim drops whitespace around the text, such as line breaks around an XML element's
            ' value; a malformed string makes FromBase64String throw a FormatException.
            Return Encoding.UTF8.GetString(Convert.FromBase64String(text.Trim()))
        End Function
    End Class

    Public Class Lang
        ''' <summary>
        ''' Shared by the whole process, so texts set once are seen by every later GetLang call;
        ''' keys compare case-sensitively.
        ''' </summary>
        Private Shared ReadOnly m_Items As New Dictionary(Of String, String)

        Public Shared Sub SetLang(ByVal key As String, ByVal value As String)
            ' Setting a key again replaces its earlier text instead of failing.
            m_Items(key) = value
        End Sub

        Public Shared Function GetLang(ByVal key As String, ByVal defaultValue As String) As String
            Dim value As String = Nothing
            If m_Items.TryGetValue(key, value) Then Return value
            Return defaultValue
        End Function
    End Class

    Public Class ResMgr
        <DllImport("user32.dll")>
        Private Shared Function SetProcessDPIAware() As Boolean
        End Function

        Public Shared Sub SetDpiAware()
            ' user32 exists on Windows only
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then SetProcessDPIAware()
        End Sub

        Public Shared ReadOnly Property ImageUpdate() As Image
            Get
                Return Global.Zenvitor.My.Resources.update
            End Get
        End Property
    End Class

    Public Module Utils
        ''' <summary>
        ''' Returns lowercase hex of the MD5 of the UTF-8 bytes; length 16 takes characters 8 to 23,
        ''' any other length the full 32, e.g. "hello" with 16 gives "bc4b2a76b9719d91".
        ''' </summary>
        Public Function md5(ByVal text As String, ByVal length As Integer) As String
            Using hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Dim hash As String = BitConverter.ToString(hasher.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
                Return If(length = 16, hash.Substring(8, 16), hash)
            End Using
        End Function

        Public Function GetHttpAcceptLanguage() As String
            Return "Accept-Language: " & CultureInfo.CurrentUICulture.Name
        End Function

        ''' <summary>
        ''' Divides by 1024 until below 1024 or at GB, so larger sizes stay in GB; Math.Round rounds
        ''' half to even and String.Format uses the current culture's decimal separator, e.g. 1536
        ''' with 2 decimals gives "1.5 KB".
        ''' </summary>
        Public Function FormatSizeFromByte(ByVal bytes As Long, ByVal decimals As Integer) As String
            Dim units As String() = {"B", "KB", "MB", "GB"}
            Dim size As Double = bytes
            Dim unit As Integer = 0
            While size >= 1024 AndAlso unit < units.Length - 1
                size /= 1024
                unit += 1
            End While
            Return String.Format("{0} {1}", Math.Round(size, decimals), units(unit))
        End Function

        Public Sub DeleteFile(ByVal path As String)
            ' File.Delete raises no error when the file is already absent.
            File.Delete(path)
        End Sub
    End Module
End Namespace
