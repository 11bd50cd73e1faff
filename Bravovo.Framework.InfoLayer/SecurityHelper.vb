''' <summary>
''' The SecurityHelper class contains routines for sanitizing and hashing strings.
''' </summary>
Public Class SecurityHelper

  ''' <summary>
  ''' Only Shared members exist, so the private constructor prevents instances.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Sanitizes a string to avoid cross-site scripting attacks.
  ''' </summary>
  ''' <param name="val_">String to sanitize.</param>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared Function SanitizeString(ByVal val_ As String) As String

    'don't bother if string is null or security rules don't apply
    If val_ Is Nothing OrElse Not SECURITY_MODE Then
      ' With SECURITY_MODE off, the input passes through unchanged, markup included.
      Return val_
    End If

    'sanitize for html in a web environment only
    If System.Web.HttpContext.Current IsNot Nothing Then
      'decode repeatedly to get our string into its simplest form
      'ex: &amp;lt;script&amp;gt; == "<script>" 
      Dim lastversion = ""

      ' Decoding repeats until nothing changes, so "&amp;lt;" becomes "&lt;" and then "<".
      ' Outside a web request this step is skipped.
      Do
        lastversion = val_
        val_ = Web.HttpContext.Current.Server.HtmlDecode(val_)
      Loop While Not lastversion = val_
    End If

    'encode special chars like & ' " < >  umlauts, etc.
    'remove scripts and formatting foo
    Return New HtmlSanitizer.HtmlSanitizer().Sanitize(val_)

  End Function
  ''' <summary>
  ''' Sanitizes a string to avoid SQL injection attacks.
  ''' </summary>
  ''' <param name="sql_">String to sanitize.</param>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared Function SanitizeSQL(ByVal sql_ As String) As String

    If sql_ Is Nothing Then
      Return sql_
    End If

    ' Each single quote is doubled, so it's becomes it''s. No other character is changed.
    sql_ = sql_.Replace("'", "''")

    Return sql_

  End Function
  ''' <summary>
  ''' Hashes a string using SHA512.
  ''' </summary>
  ''' <param name="str_">String to hash.</param>
  ''' <value>String</value>
  ''' <returns>String</returns>
  ''' <remarks>
  ''' Used for passwords or digital signatures.
  ''' </remarks>
  Public Shared Function HashString(ByVal str_ As String) As String

    If str_ Is Nothing Then
      ' Nothing returns Nothing rather than a hash.
      Return str_
    End If

    'Step 1. Create a Byte array from the source string.  
    Dim byteSourceText As Byte() = System.Text.Encoding.ASCII.GetBytes(str_)

    'Step 2. Compute the hashed value using SHA512.  
    Dim shaSHA = New System.Security.Cryptography.SHA512Managed()
    ' ASCII maps every non-ASCII character to '?', so strings differing only in such characters
    ' give the same hash.
    Dim hashBytes = shaSHA.ComputeHash(byteSourceText)

    'Step 3. Convert the returned hash value to Hexadecimal.  
    Dim hashBuilder = New System.Text.StringBuilder()
    For i As Integer = 0 To hashBytes.Length - 1
      ' "x2" gives two lower-case hex digits per byte, so 64 bytes make 128 characters.
      hashBuilder.Append(hashBytes(i).ToString("x2"))
    Next

    Return hashBuilder.ToString()

  End Function

End Class
