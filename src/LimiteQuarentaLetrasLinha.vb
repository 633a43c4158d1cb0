' Hard-wraps text so no output line is longer than a character limit: 40 in two of the functions,
' a caller-given count in LimitarCaracterPorLinha. Each function splits the input into lines, cuts
' any line longer than the limit into consecutive chunks of exactly that length plus a shorter
' tail, and rejoins everything with CrLf. Breaks fall at the character count, not at spaces, so
' words can be split. The three bodies repeat the same algorithm, so a change to the wrapping has
' to be made in each.
Imports System.Data.SqlClient
Module LimiteQuarentaLetrasLinha
    Function LimitarQuararentaLetraLinha(ByVal EntradaTexto)
        Dim TextoFinal As String = ""
        Dim limiteCaracteres As Integer = 40
        Try
            Dim TextoInserir As String = ""
            Dim texto As String = EntradaTexto

            ' Whatever characters the split leaves behind, the two Replace calls below strip any
            ' remaining CR or LF from each piece, so lengths count only the text itself.
            Dim linhas() As String = texto.Split(vbCrLf)
            Dim cont As Integer = 0
            For Each linha As String In linhas
                linha = linha.Replace(vbCr, "")
                linha = linha.Replace(vbLf, "")
                Dim TextoProLinha As String = linha
                Dim quebrado As String = ""

                ' A line at or under the limit is kept whole; for example, a 95-character line
                ' becomes chunks of 40, 40 and 15.
                If TextoProLinha.Length > limiteCaracteres Then

                    Dim falta As String = TextoProLinha
                    Dim caractereNaoInseridos As Integer

                    Dim resto1 As String = TextoProLinha.Substring(0, limiteCaracteres)
                    falta = TextoProLinha.Remove(0, limiteCaracteres)
                    quebrado = resto1

                    Dim contador As Integer = 0
                    Do
                        contador = falta.Length
                        If contador > 0 Then
                            ' Full chunks are cut while at least the limit remains; a remainder of
                            ' exactly the limit, such as the second half of an 80-character line,
                            ' is taken here as a full chunk, leaving falta empty so the loop ends.
                            If contador >= limiteCaracteres Then

                                Dim resto As String = falta.Substring(0, limiteCaracteres)
                                falta = falta.Remove(0, limiteCaracteres)
                                quebrado = quebrado & vbCrLf & resto
                            Else
                                ' Shorter tail: appended as the last chunk, then emptied so the
                                ' loop condition fails.
                                If falta <> "" Then
                                    quebrado = quebrado & vbCrLf & falta
                                    falta = falta.Remove(0, contador)
                                End If

                            End If

                        End If

                        ' Recomputed after each cut so the loop stops as soon as nothing is left.
                        contador = falta.Length
                    Loop While contador > 0
                Else
                    quebrado = TextoProLinha
                End If

                ' Pieces are joined with CrLf, but while nothing has been collected an empty piece
                ' leaves TextoInserir empty, so blank lines at the very start of the input are
                ' dropped.
                If TextoInserir = "" Then
                    TextoInserir = quebrado
                Else
                    TextoInserir = TextoInserir & vbCrLf & quebrado
                End If
                cont = cont + 1
            Next
            TextoFinal = TextoInserir
        Catch ex As Exception

        End Try

        Return TextoFinal
    End Function
    ''' <summary>
    ''' Same wrapping as LimitarQuararentaLetraLinha with the limit taken from QuantidadeLimite, but
    ''' TextoFinal starts as the input, so a failure inside the Try returns the text unchanged
    ''' instead of empty.
    ''' </summary>
    Function LimitarCaracterPorLinha(ByVal EntradaTexto, ByVal QuantidadeLimite)
        Dim TextoFinal As String = EntradaTexto
        Dim CaracteresPorLinha = QuantidadeLimite.ToString
        ' An argument whose text form is empty skips wrapping and hands the input back as is.
        If CaracteresPorLinha.Count = 0 Then
            Return TextoFinal
        End If

        ' Converted to Integer implicitly; a limit that makes Substring throw, such as a negative
        ' one, lands in the Catch below.
        Dim limiteCaracteres As Integer = QuantidadeLimite
        Try
            Dim TextoInserir As String = ""
            Dim texto As String = EntradaTexto

            Dim linhas() As String = texto.Split(vbCrLf)
            Dim cont As Integer = 0
            For Each linha As String In linhas
                linha = linha.Replace(vbCr, "")
                linha = linha.Replace(vbLf, "")
                Dim TextoProLinha As String = linha
                Dim quebrado As String = ""

                If TextoProLinha.Length > limiteCaracteres Then

                    Dim falta As String = TextoProLinha
                    Dim caractereNaoInseridos As Integer

                    Dim resto1 As String = TextoProLinha.Substring(0, limiteCaracteres)
                    falta = TextoProLinha.Remove(0, limiteCaracteres)
                    quebrado = resto1

                    Dim contador As Integer = 0
                    Do
                        contador = falta.Length
                        If contador > 0 Then
                            If contador >= limiteCaracteres Then

                                Dim resto As String = falta.Substring(0, limiteCaracteres)
                                falta = falta.Remove(0, limiteCaracteres)
                                quebrado = quebrado & vbCrLf & resto
                            Else
                                If falta <> "" Then
                                    quebrado = quebrado & vbCrLf & falta
                                    falta = falta.Remove(0, contador)
                                End If

                            End If

                        End If

                        contador = falta.Length
                    Loop While contador > 0
                Else
                    quebrado = TextoProLinha
                End If

                If TextoInserir = "" Then
                    TextoInserir = quebrado
                Else
                    TextoInserir = TextoInserir & vbCrLf & quebrado
                End If
                cont = cont + 1
            Next
            TextoFinal = TextoInserir
        Catch ex As Exception

        End Try

        Return TextoFinal
    End Function

    ''' <summary>
    ''' Identical to LimitarQuararentaLetraLinha: fixed limit of 40 and an empty result on failure.
    ''' </summary>
    Function LimitarQuararentaLetraLinhaAutomatico(ByVal EntradaTexto)
        Dim TextoFinal As String = ""
        Dim limiteCaracteres As Integer = 40
        Try
            Dim TextoInserir As String = ""
            Dim texto As String = EntradaTexto

            Dim linhas() As String = texto.Split(vbCrLf)
            Dim cont As Integer = 0
            For Each linha As String In linhas
                linha = linha.Replace(vbCr, "")
                linha = linha.Replace(vbLf, "")
                Dim TextoProLinha As String = linha
                Dim quebrado As String = ""

                If TextoProLinha.Length > limiteCaracteres Then

                    Dim falta As String = TextoProLinha
                    Dim caractereNaoInseridos As Integer

                    Dim resto1 As String = TextoProLinha.Substring(0, limiteCaracteres)
                    falta = TextoProLinha.Remove(0, limiteCaracteres)
                    quebrado = resto1

                    Dim contador As Integer = 0
                    Do
                        contador = falta.Length
                        If contador > 0 Then
                            If contador >= limiteCaracteres Then

                                Dim resto As String = falta.Substring(0, limiteCaracteres)
                                falta = falta.Remove(0, limiteCaracteres)
                                quebrado = quebrado & vbCrLf & resto
                            Else
                                If falta <> "" Then
                                    quebrado = quebrado & vbCrLf & falta
                                    falta = falta.Remove(0, contador)
                                End If

                            End If

                        End If

                        contador = falta.Length
                    Loop While contador > 0
                Else
                    quebrado = TextoProLinha
                End If

                If TextoInserir = "" Then
                    TextoInserir = quebrado
                Else
                    TextoInserir = TextoInserir & vbCrLf & quebrado
                End If
                cont = cont + 1
            Next
            TextoFinal = TextoInserir
        Catch ex As Exception

        End Try

        Return TextoFinal
    End Function
End Module
