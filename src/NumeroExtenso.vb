' Spells out a positive decimal amount as words for money, with a whole part, a singular or plural
' currency word, and optionally cents. The constructor builds the number-word tables and currency
' labels once through the session's TraduzPalavra. NumeroParaExtenso then splits the amount,
' spells each part with the recursive converter, joins the pieces with loose spacing and cleans
' the text. Connecting words such as "e" and "mil" are translated again on every call.
Option Explicit On
Option Strict On

Public Class NumeroExtenso

    Private m As Sessao
    ''' <summary>
    ''' Indexed directly by the number 1 to 19, so slot 0 holds an empty string to keep the indexes
    ''' aligned.
    ''' </summary>
    Private strUnidades() As String
    Private strDezenas() As String
    ''' <summary>
    ''' Slot 1 is used only for exactly 100, because 101 to 199 are built from "cento" instead.
    ''' </summary>
    Private strCentenas() As String
    Private strErrorString As String
    Private strMoeda As String
    Private strMoedas As String
    Private strCentesimo As String
    Private strCentesimos As String

    ''' <summary>
    ''' Scale 2 makes this 0.01, the smallest amount that is spelled out; anything below it returns
    ''' "zero".
    ''' </summary>
    Private Shared decMin As Decimal = New Decimal(1, 0, 0, False, 2)
    ''' <summary>
    ''' Upper bound of the accepted range, held as a decimal with two decimal places like decMin.
    ''' </summary>
    Private Shared decMax As Decimal = New Decimal(1569325055, 23283064, 0, False, 2)

    Public Sub New(ByVal DLLSessao As Sessao)
        Dim strRet() As String

        m = DLLSessao

        strUnidades = {"",
                       m.TraduzPalavra("um", False, False),
                       m.TraduzPalavra("dois", False, False),
                       m.TraduzPalavra("três", False, False),
                       m.TraduzPalavra("quatro", False, False),
                       m.TraduzPalavra("cinco", False, False),
                       m.TraduzPalavra("seis", False, False),
                       m.TraduzPalavra("sete", False, False),
                       m.TraduzPalavra("oito", False, False),
                       m.TraduzPalavra("nove", False, False),
                       m.TraduzPalavra("dez", False, False),
                       m.TraduzPalavra("onze", False, False),
                       m.TraduzPalavra("doze", False, False),
                       m.TraduzPalavra("treze", False, False),
                       m.TraduzPalavra("quatorze", False, False),
                       m.TraduzPalavra("quinze", False, False),
                       m.TraduzPalavra("dezesseis", False, False),
                       m.TraduzPalavra("dezessete", False, False),
                       m.TraduzPalavra("dezoito", False, False),
                       m.TraduzPalavra("dezenove", False, False)}

        strDezenas = {"",
                      m.TraduzPalavra("dez", False, False),
                      m.TraduzPalavra("vinte", False, False),
                      m.TraduzPalavra("trinta", False, False),
                      m.TraduzPalavra("quarenta", False, False),
                      m.TraduzPalavra("cinquenta", False, False),
                      m.TraduzPalavra("sessenta", False, False),
                      m.TraduzPalavra("setenta", False, False),
                      m.TraduzPalavra("oitenta", False, False),
                      m.TraduzPalavra("noventa", False, False)}

        strCentenas = {"",
                       m.TraduzPalavra("cem", False, False),
                       m.TraduzPalavra("duzentos", False, False),
                       m.TraduzPalavra("trezentos", False, False),
                       m.TraduzPalavra("quatrocentos", False, False),
                       m.TraduzPalavra("quinhentos", False, False),
                       m.TraduzPalavra("seiscentos", False, False),
                       m.TraduzPalavra("setecentos", False, False),
                       m.TraduzPalavra("oitocentos", False, False),
                       m.TraduzPalavra("novecentos", False, False)}

        strErrorString = m.TraduzPalavra("Valor fora da faixa", False, False)

        ' Element 0 is used as the singular currency word and element 1 as the plural.
        strRet = modPUBLICO.RetornaMoedaLocal()
        ' Currency and cent words are padded with spaces so they can be appended without
        ' separators; LimpaEspacos later collapses the doubled spaces.
        strMoeda = " " + strRet(0) + " "
        strMoedas = " " + strRet(1) + " "
        strCentesimo = " " + m.TraduzPalavra("centavo", False, False) + " "
        strCentesimos = " " + m.TraduzPalavra("centavos", False, False) + " "
    End Sub

    ''' <summary>
    ''' Returns an empty string for 0, for negatives and for values above 999999999999999. A zero
    ''' remainder therefore adds nothing, so 2000 gives "dois mil " and nothing follows "mil".
    ''' </summary>
    Private Function ConversaoRecursiva(ByVal intNumero As Long) As String

        Dim lngResto As Long = 0
        Dim lngCentenas As Long

        If intNumero >= 1 AndAlso intNumero <= 19 Then
            Return strUnidades(CInt(intNumero))
        Else
            Select Case intNumero
                Case 20L, 30L, 40L, 50L, 60L, 70L, 80L, 90L
                    Return strDezenas(CInt(intNumero \ 10)) + " "
                ' Math.DivRem returns the quotient, the tens digit. For 21 this gives
                ' strDezenas(2), then " e ", then the recursion on 1, which yields "vinte e um".
                Case 21L To 29L, 31L To 39L, 41L To 49L, 51L To 59L, 61L To 69L, 71L To 79L, 81L To 89L, 91L To 99L
                    Return strDezenas(CInt(Math.DivRem(intNumero, 10, lngResto))) + " " + m.TraduzPalavra("e", False, False) + " " + ConversaoRecursiva(intNumero Mod 10)
                Case 100L, 200L, 300L, 400L, 500L, 600L, 700L, 800L, 900L
                    Return strCentenas(CInt(intNumero \ 100)) + " "
                Case 101L To 199L
                    ' For 150 this gives "cento e " followed by the recursion on 50, "cinquenta ".
                    Return " " + m.TraduzPalavra("cento", False, False) + " " + m.TraduzPalavra("e", False, False) + " " + ConversaoRecursiva(intNumero Mod 100)
                Case 201L To 299L, 301L To 399L, 401L To 499L, 501L To 599L, 601L To 699L, 701L To 799L, 801L To 899L, 901L To 999L
                    Return strCentenas(CInt(Math.DivRem(intNumero, 100, lngResto))) + " " + m.TraduzPalavra("e", False, False) + " " + ConversaoRecursiva(intNumero Mod 100)

                ' The thousands count is itself spelled recursively. For 1234 this gives "um",
                ' then "mil", then the recursion on 234, "duzentos e trinta e quatro".
                Case 1000L To 999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000, lngCentenas)) + " " + m.TraduzPalavra("mil", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000)
                ' Any count of exactly one million takes the singular word, while 2000000 and
                ' above use "milhões" on the next branch. The billion and trillion ranges repeat
                ' this split.
                Case 1000000L To 1999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000, lngCentenas)) + " " + m.TraduzPalavra("milhão", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000)
                Case 2000000L To 999999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000, lngCentenas)) + " " + m.TraduzPalavra("milhões", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000)
                Case 1000000000L To 1999999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000000, lngCentenas)) + " " + m.TraduzPalavra("bilhão", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000000)
                Case 2000000000L To 999999999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000000, lngCentenas)) + " " + m.TraduzPalavra("bilhões", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000000)
                Case 1000000000000L To 1999999999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000000000, lngCentenas)) + " " + m.TraduzPalavra("trilhão", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000000000)
                Case 2000000000000L To 999999999999999L
                    Return ConversaoRecursiva(Math.DivRem(intNumero, 1000000000000, lngCentenas)) + " " + m.TraduzPalavra("trilhões", False, False) + " " + ConversaoRecursiva(intNumero Mod 1000000000000)

            End Select
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Collapses each run of space characters into one and trims the ends. Other whitespace, such
    ''' as tabs, is kept as is.
    ''' </summary>
    Private Function LimpaEspacos(ByVal strTexto As String) As String
        Dim intContador As Integer
        Dim strResult As String = ""
        Dim blnUltimoEspaco As Boolean

        blnUltimoEspaco = False
        For intContador = 0 To strTexto.Length - 1
            If strTexto(intContador) <> " "c Then
                strResult += strTexto(intContador)
                blnUltimoEspaco = False
            ElseIf blnUltimoEspaco = False Then
                strResult += strTexto(intContador)
                blnUltimoEspaco = True
            End If
        Next
        Return strResult.Trim()
    End Function

    Public Function NumeroParaExtenso(ByVal decNumero As Decimal) As String
        Dim strResultado As String
        Dim lngReais As Long
        Dim lngCentavos As Long

        strResultado = ""
        ' Anything outside decMin to decMax, including zero and negatives, skips all of this.
        If decNumero >= decMin AndAlso decNumero <= decMax Then
            lngReais = CLng(Math.Truncate(decNumero))
            ' Cents are truncated, not rounded. For 1.999 the fraction 0.999 times 100 becomes 99.
            lngCentavos = CLng(Math.Truncate((decNumero - Math.Truncate(decNumero)) * 100))
            ' A whole part of 0 spells as an empty string but still takes the singular currency
            ' word. For 0.25 the text starts with that word, followed by "e vinte e cinco
            ' centavos".
            strResultado += ConversaoRecursiva(lngReais) + If(lngReais <= 1, strMoeda, strMoedas)
            If lngCentavos > 0 Then
                strResultado += " " + m.TraduzPalavra("e", False, False) + " " + ConversaoRecursiva(lngCentavos) + If(lngCentavos = 1, strCentesimo, strCentesimos)
            End If
        Else
            ' This literal is returned untranslated, and it skips the cleanup and capitalization
            ' below.
            Return "zero"
        End If
        strResultado = LimpaEspacos(strResultado)
        ' Everything after the first character is lowercased, including any capitals in the
        ' translated words. For 1.5 the result reads "Um", then the currency word, then "e
        ' cinquenta centavos".
        Return strResultado.Substring(0, 1).ToUpper + strResultado.Substring(1).ToLower

    End Function

End Class
