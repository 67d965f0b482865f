''' <summary>
''' Turns a string into another one character by character through a fixed substitution table.
''' Letters become symbols or digits, digits become capital letters, and the listed symbols become
''' letters.
''' </summary>
Public Class SonnetURLEncrypter
  ''' <summary>
  ''' Builds the result by appending each mapped character to s. Because s starts as Nothing, an
  ''' empty input returns Nothing rather than an empty string, and a Nothing input throws on
  ''' ToCharArray.
  ''' </summary>
  Public Shared Function encrypt(ByVal aString As String) As String
    Dim charArray As Char() = aString.ToCharArray()
    Dim c As Char
    Dim s As String
    For Each c In charArray
      s = s & encryptCharacter(c)
    Next
    Return s
  End Function

  ''' <summary>
  ''' A character with no case, such as a space or a slash, leaves the Select without a Return, so
  ''' the function gives the default Char (code 0), and that is appended. Example: "Ab1" gives
  ''' "!1S".
  ''' </summary>
  Private Shared Function encryptCharacter(ByVal aChar As Char) As Char
    Select Case aChar
      Case "A" : Return "!"c
      Case "B" : Return "@"c
      Case "C" : Return "#"c
      Case "D" : Return "$"c
      Case "E" : Return "%"c
      Case "F" : Return "^"c
      Case "G" : Return "&"c
      Case "H" : Return "*"c
      Case "I" : Return "("c
      Case "J" : Return ")"c
      Case "K" : Return "_"c
      Case "L" : Return "+"c
      Case "M" : Return "-"c
      Case "N" : Return "="c
      Case "O" : Return ":"c
      Case "P" : Return ";"c
      Case "Q" : Return "["c
      Case "R" : Return "]"c
      Case "S" : Return "\"c
      Case "T" : Return "{"c
      Case "U" : Return "}"c
      Case "V" : Return ","c
      Case "W" : Return "."c
      Case "X" : Return "?"c
      Case "Y" : Return "~"c
      Case "Z" : Return "`"c

      Case "a" : Return "9"c
      Case "b" : Return "1"c
      Case "c" : Return "2"c
      Case "d" : Return "3"c
      Case "e" : Return "5"c
      Case "f" : Return "4"c
      Case "g" : Return "7"c
      Case "h" : Return "6"c
      Case "i" : Return "8"c
      Case "j" : Return "0"c
      Case "k" : Return "a"c
      Case "l" : Return "c"c
      Case "m" : Return "d"c
      Case "n" : Return "e"c
      Case "o" : Return "u"c
      Case "p" : Return "i"c
      Case "q" : Return "j"c
      Case "r" : Return "l"c
      Case "s" : Return "m"c
      Case "t" : Return "p"c
      Case "u" : Return "o"c
      Case "v" : Return "r"c
      Case "w" : Return "q"c
      Case "x" : Return "s"c
      Case "y" : Return "t"c
      Case "z" : Return "v"c

        ' switch 0-9 to upper case
      Case "0" : Return "D"c
      Case "1" : Return "S"c
      Case "2" : Return "X"c
      Case "3" : Return "W"c
      Case "4" : Return "M"c
      Case "5" : Return "P"c
      Case "6" : Return "Z"c
      Case "7" : Return "R"c
      Case "8" : Return "Q"c
      Case "9" : Return "I"c

      ' Symbols map back to capital letters, but not always to the letter that produced them. D
      ' gives "$", yet "$" gives E, so running the mapping twice does not restore the input.
      Case "!" : Return "A"c
      Case "@" : Return "B"c
      Case "#" : Return "C"c
      Case "$" : Return "E"c
      Case "%" : Return "F"c
      Case "^" : Return "G"c
      Case "&" : Return "H"c
      Case "*" : Return "J"c
      Case "(" : Return "K"c
      Case ")" : Return "L"c
      Case "_" : Return "N"c
      Case "+" : Return "O"c
      Case "-" : Return "T"c
      Case "=" : Return "U"c
      Case ":" : Return "V"c
      Case "\" : Return "Y"c
      ' From ";" onward, symbols map to lowercase letters instead of capitals.
      Case ";" : Return "b"c
      Case "[" : Return "f"c
      Case "]" : Return "g"c
      Case "{" : Return "h"c
      Case "}" : Return "k"c
      Case "," : Return "n"c
      Case "." : Return "z"c
      Case "?" : Return "y"c
      Case "~" : Return "w"c
      Case "`" : Return "x"c
    End Select
  End Function

End Class
