Namespace MathFunctions
    ''' <summary>
    ''' Works out arithmetic expressions: numbers, named parameters (case ignored), brackets, unary
    ''' signs, ^ above * and / above + and -. "2 + x * (3 - 1)" with x = 4 gives 10.
    ''' </summary>
    Public Class MathParser
        ''' <summary>
        ''' Lives across Calculate calls, so names added once stay usable. SmallBasic.MathEval adds
        ''' each program variable here, and adding the same name again in any case throws.
        ''' </summary>
        Public ReadOnly Property Parameters As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' _Text and _Pos are the cursor that every Parse function reads and advances, so one
        ''' instance works out one expression at a time.
        ''' </summary>
        Private _Text As String
        Private _Pos As Integer

        ''' <summary>
        ''' Resets the cursor, parses a whole sum, then demands that all text be used: "2 3" reads
        ''' 2, stops before the 3 and throws "Unexpected '3' at 3", a 1-based position.
        ''' </summary>
        Public Function Calculate(ByVal Expression As String) As Double
            _Text = Expression
            _Pos = 0
            Dim Result = ParseSum()
            SkipSpaces()
            If _Pos < _Text.Length Then Throw New FormatException("Unexpected '" & _Text(_Pos) & "' at " & (_Pos + 1))
            Return Result
        End Function

        Private Sub SkipSpaces()
            While _Pos < _Text.Length AndAlso Char.IsWhiteSpace(_Text(_Pos))
                _Pos += 1
            End While
        End Sub

        ''' <summary>
        ''' Skips whitespace first, so spaces may stand between any tokens; on no match the cursor
        ''' stays just past the spaces.
        ''' </summary>
        Private Function Take(ByVal Symbol As Char) As Boolean
            SkipSpaces()
            If _Pos < _Text.Length AndAlso _Text(_Pos) = Symbol Then
                _Pos += 1
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Loops rather than recursing, so plus and minus group to the left: "8 - 3 - 2" gives (8 -
        ''' 3) - 2 = 3.
        ''' </summary>
        Private Function ParseSum() As Double
            Dim Value = ParseProduct()
            Do
                If Take("+"c) Then
                    Value += ParseProduct()
                ElseIf Take("-"c) Then
                    Value -= ParseProduct()
                Else
                    Return Value
                End If
            Loop
        End Function

        Private Function ParseProduct() As Double
            Dim Value = ParseUnary()
            Do
                If Take("*"c) Then
                    Value *= ParseUnary()
                ElseIf Take("/"c) Then
                    ' Double division does not throw: "1 / 0" gives Infinity.
                    Value /= ParseUnary()
                Else
                    Return Value
                End If
            Loop
        End Function

        ''' <summary>
        ''' A leading sign wraps the whole power, so "-2 ^ 2" gives -4, and an exponent may carry
        ''' its own sign, so "2 ^ -1" gives 0.5.
        ''' </summary>
        Private Function ParseUnary() As Double
            If Take("-"c) Then Return -ParseUnary()
            If Take("+"c) Then Return ParseUnary()
            Dim Value = ParseAtom()
            ' Powers group to the right: 2 ^ 3 ^ 2 is 2 ^ 9.
            If Take("^"c) Then Return Value ^ ParseUnary()
            Return Value
        End Function

        Private Function ParseAtom() As Double
            If Take("("c) Then
                Dim Value = ParseSum()
                If Not Take(")"c) Then Throw New FormatException("Missing ')'")
                Return Value
            End If
            SkipSpaces()
            Dim Start = _Pos
            ' Digits and dots are taken together and parsed with the invariant culture, so "." is
            ' always the decimal point; "1.2.3" fails in Double.Parse, and "1e3" stops at the "e".
            If _Pos < _Text.Length AndAlso (Char.IsDigit(_Text(_Pos)) OrElse _Text(_Pos) = "."c) Then
                While _Pos < _Text.Length AndAlso (Char.IsDigit(_Text(_Pos)) OrElse _Text(_Pos) = "."c)
                    _Pos += 1
                End While
                Return Double.Parse(_Text.Substring(Start, _Pos - Start), Globalization.CultureInfo.InvariantCulture)
            End If
            ' Reached only when no digit or dot starts the atom, so a name begins with a letter or
            ' underscore; "2x" reads 2 and then fails on the x.
            While _Pos < _Text.Length AndAlso (Char.IsLetterOrDigit(_Text(_Pos)) OrElse _Text(_Pos) = "_"c)
                _Pos += 1
            End While
            If _Pos = Start Then Throw New FormatException("Number or name expected at " & (Start + 1))
            Dim Name = _Text.Substring(Start, _Pos - Start)
            Dim Parameter As Double
            If Parameters.TryGetValue(Name, Parameter) Then Return Parameter
            Throw New FormatException("Unknown name '" & Name & "'")
        End Function
    End Class
End Namespace
