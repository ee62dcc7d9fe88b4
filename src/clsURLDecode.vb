' Turns percent escapes back into characters using one fixed replacement per listed escape,
' applied in a set order, rather than a general decoder. Any %XX not listed stays as it is, and
' because matching is case-sensitive, lower-case hex such as %3a is also left alone. No
' replacement yields a new "%" until the final %25 step. Each call therefore undoes exactly one
' layer of encoding, which is why YouTubeVideoURL calls it twice.
Imports System.Text.RegularExpressions
Public Class clsURLDecode
    ''' <summary>
    ''' With no As clause the result is typed Object, and the caller assigns it back to a String.
    ''' </summary>
    Public Function DecodeString(ByVal strStringToDecode As String)
        Try

            ' Handles the common fully encoded scheme prefix in one step, before the single-escape
            ' lines below.
            strStringToDecode = Regex.Replace(strStringToDecode, "http%3A%2F%2F", "http://")
            strStringToDecode = Regex.Replace(strStringToDecode, "%21", "!")
            strStringToDecode = Regex.Replace(strStringToDecode, "%20", Space(1))
            strStringToDecode = Regex.Replace(strStringToDecode, "%22", Chr(34))
            strStringToDecode = Regex.Replace(strStringToDecode, "%23", "#")
            ' A lone $ with no group reference after it is taken literally by .NET in a
            ' replacement string, so %24 yields $.
            strStringToDecode = Regex.Replace(strStringToDecode, "%24", "$")
            strStringToDecode = Regex.Replace(strStringToDecode, "%26", "&")
            strStringToDecode = Regex.Replace(strStringToDecode, "%27", Chr(39))
            strStringToDecode = Regex.Replace(strStringToDecode, "%28", "(")
            strStringToDecode = Regex.Replace(strStringToDecode, "%29", ")")
            strStringToDecode = Regex.Replace(strStringToDecode, "%2A", "*")
            strStringToDecode = Regex.Replace(strStringToDecode, "%2B", "+")
            strStringToDecode = Regex.Replace(strStringToDecode, "%2C", ",")

            ' Escapes for digits and unreserved punctuation are listed too, so over-encoded text
            ' such as %2D or %31 still decodes.
            strStringToDecode = Regex.Replace(strStringToDecode, "%2D", "-")
            strStringToDecode = Regex.Replace(strStringToDecode, "%2E", ".")
            strStringToDecode = Regex.Replace(strStringToDecode, "%2F", "/")
            strStringToDecode = Regex.Replace(strStringToDecode, "%30", "0")
            strStringToDecode = Regex.Replace(strStringToDecode, "%31", "1")
            strStringToDecode = Regex.Replace(strStringToDecode, "%32", "2")
            strStringToDecode = Regex.Replace(strStringToDecode, "%33", "3")
            strStringToDecode = Regex.Replace(strStringToDecode, "%34", "4")
            strStringToDecode = Regex.Replace(strStringToDecode, "%35", "5")
            strStringToDecode = Regex.Replace(strStringToDecode, "%36", "6")
            strStringToDecode = Regex.Replace(strStringToDecode, "%37", "7")
            strStringToDecode = Regex.Replace(strStringToDecode, "%38", "8")
            strStringToDecode = Regex.Replace(strStringToDecode, "%39", "9")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3A", ":")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3B", ";")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3C", "<")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3D", "=")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3E", ">")
            strStringToDecode = Regex.Replace(strStringToDecode, "%3F", "?")
            strStringToDecode = Regex.Replace(strStringToDecode, "%40", "@")
            strStringToDecode = Regex.Replace(strStringToDecode, "%5B", "[")
            ' The backslash produced here survives decoding; in YouTubeVideoURL it is then removed
            ' along with every other backslash.
            strStringToDecode = Regex.Replace(strStringToDecode, "%5C", "\")
            strStringToDecode = Regex.Replace(strStringToDecode, "%5D", "]")
            strStringToDecode = Regex.Replace(strStringToDecode, "%5E", "^")
            strStringToDecode = Regex.Replace(strStringToDecode, "%5F", "_")
            strStringToDecode = Regex.Replace(strStringToDecode, "%60", "`")
            strStringToDecode = Regex.Replace(strStringToDecode, "%7B", "{")
            strStringToDecode = Regex.Replace(strStringToDecode, "%7C", "|")

            strStringToDecode = Regex.Replace(strStringToDecode, "%7D", "}")
            strStringToDecode = Regex.Replace(strStringToDecode, "%7E", "~")

            ' Only these four escapes at %80 and above are mapped, each to a single typographic
            ' character; other high escapes pass through.
            strStringToDecode = Regex.Replace(strStringToDecode, "%82", "‚")
            strStringToDecode = Regex.Replace(strStringToDecode, "%84", "„")
            strStringToDecode = Regex.Replace(strStringToDecode, "%89", "‰")
            strStringToDecode = Regex.Replace(strStringToDecode, "%88", "ˆ")

            ' Only lower-case letters are listed; escapes for upper-case letters are absent and
            ' pass through unchanged.
            strStringToDecode = Regex.Replace(strStringToDecode, "%61", "a")
            strStringToDecode = Regex.Replace(strStringToDecode, "%62", "b")
            strStringToDecode = Regex.Replace(strStringToDecode, "%63", "c")
            strStringToDecode = Regex.Replace(strStringToDecode, "%64", "d")
            strStringToDecode = Regex.Replace(strStringToDecode, "%65", "e")
            strStringToDecode = Regex.Replace(strStringToDecode, "%66", "f")
            strStringToDecode = Regex.Replace(strStringToDecode, "%67", "g")
            strStringToDecode = Regex.Replace(strStringToDecode, "%68", "h")
            strStringToDecode = Regex.Replace(strStringToDecode, "%69", "i")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6A", "j")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6B", "k")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6C", "l")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6D", "m")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6E", "n")
            strStringToDecode = Regex.Replace(strStringToDecode, "%6F", "o")
            strStringToDecode = Regex.Replace(strStringToDecode, "%70", "p")
            strStringToDecode = Regex.Replace(strStringToDecode, "%71", "q")
            strStringToDecode = Regex.Replace(strStringToDecode, "%72", "r")
            strStringToDecode = Regex.Replace(strStringToDecode, "%73", "s")
            strStringToDecode = Regex.Replace(strStringToDecode, "%74", "t")
            strStringToDecode = Regex.Replace(strStringToDecode, "%75", "u")
            strStringToDecode = Regex.Replace(strStringToDecode, "%76", "v")
            strStringToDecode = Regex.Replace(strStringToDecode, "%77", "w")
            strStringToDecode = Regex.Replace(strStringToDecode, "%78", "x")
            strStringToDecode = Regex.Replace(strStringToDecode, "%79", "y")
            strStringToDecode = Regex.Replace(strStringToDecode, "%7A", "z")
            ' This runs last, so the bare % it leaves is not decoded again in the same call. For
            ' example, %253A becomes %3A, which only a second call turns into a colon.
            strStringToDecode = Regex.Replace(strStringToDecode, "%25", "%")

            ' Returns the text with every listed escape replaced once.
            Return strStringToDecode
        Catch ex As Exception
            ' Returns the text decoded so far with the error note and message appended. For a
            ' Nothing input, Regex.Replace throws at once, and the result is just the note plus
            ' the message.
            Return strStringToDecode + "Error In URLDecode Class" + ex.Message

        End Try

    End Function

End Class
