' Drives a Virdi fingerprint scanner through the UCBioBSP SDK and also matches stored templates on
' the server side. VirdiFOH02 reads the device's init info when it is built, replaces the template
' format, enroll security level and capture count with values from code and session settings, and
' writes them back. CapturarBiometria then enumerates devices, opens the first one, captures one
' finger and can verify it against a given template. It fills a TemplateScanner with the quality,
' a UTF-16 text-encoded template, the raw image bytes and a bitmap built by GeracaoImagemDigital,
' then closes the device. ReconhecimentoRemoto keeps a FastSearch engine and an id-to-matricula
' dictionary in step with the pessoas_digitais table, loading by highest id, and identifies raw
' templates against it.
Imports Galnelia.Comum.ScannersDigitais
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports UNIONCOMM.SDK.UCBioBSP
Imports UNIONCOMM.SDK.UCBioBSP.UCBioAPI.FastSearch
Imports UNIONCOMM.SDK.UCBioBSP.UCBioAPI.Type
Public Class VirdiFOH02

    ''' <summary>
    ''' SDK instance shared by capture, configuration and FIR conversions; _exportacao wraps it for
    ''' the image export used by ObterDadosImagemDigital.
    ''' </summary>
    Private _ucBioApi As UCBioAPI
    Private _exportacao As UCBioAPI.Export
    ''' <summary>
    ''' Filled by CarregarHamsters on every capture; entries are appended and never removed, and
    ''' capture opens and closes only the entry at index 0.
    ''' </summary>
    Private _hamsters As List(Of Hamster)
    ''' <summary>
    ''' Holds the values read in CarregarConfiguracoes; if GetInitInfo fails it stays the empty
    ''' instance made in the constructor, so TimeoutPadrao is then 0 when Capture runs.
    ''' </summary>
    Private _configuracoes As Configuracoes
    Private _sessao As Sessao

    ''' <summary>
    ''' Mirror of the SDK's INIT_INFO_0 fields; the two TransformarDadosConfiguracao overloads
    ''' convert between the two field by field.
    ''' </summary>
    Public Class Configuracoes
        Public Property NumeroMaximoDedosPorCaptura As UInteger
        Public Property QuantidadeCapturasNecessarias As UInteger
        Public Property QuantidadeExemplosPorDedo As UInteger
        Public Property TimeoutPadrao As Integer
        Public Property NivelSegurancaCaptura As UInteger
        Public Property NivelSegurancaVerificacao As UInteger
        Public Property NivelSegurancaIdentificacao As UInteger
        Public Property FormatoTemplate As UInteger
    End Class

    ''' <summary>
    ''' ID is the packed value that CarregarHamsters builds and that OpenDevice and CloseDevice
    ''' receive.
    ''' </summary>
    Private Class Hamster
        Public Property ID As Short
        Public Property Nome As String
        Public Property Descricao As String
    End Class

    ''' <summary>
    ''' Wraps raw 8-bit grayscale pixels in an in-memory BMP file: a 14-byte file header, a 40-byte
    ''' info header, a 256-entry grey palette, then one byte per pixel, which puts the pixels at
    ''' offset 1078.
    ''' </summary>
    Private Class GeracaoImagemDigital

        ''' <summary>
        ''' GerarImagem sets these sizes before it calls the Carregar* helpers, and the helpers
        ''' compute their buffer offsets from them, so the helpers depend on being called from
        ''' GerarImagem.
        ''' </summary>
        Private _tamanhoCabecalhoArquivoBitmap As Integer
        Private _tamanhoCabecalhoBitmap As Integer
        Private _tamanhoRgbBitmap As Integer

        ''' <summary>
        ''' Any exception, for example bytesImagem holding fewer than largura*altura bytes, makes
        ''' this return Nothing instead of an image.
        ''' </summary>
        Public Function GerarImagem(bytesImagem As Byte(), largura As Integer, altura As Integer) As Image

            Try
                Dim cabecalhoArquivoBitmap = CriarCabecalhoArquivoBitmap(largura, altura)
                Dim cabecalhoBitmap = CriarCabecalhoBitmap(largura, altura)
                Dim imagem As Image
                Dim tamanhoImagem = largura * altura

                _tamanhoCabecalhoArquivoBitmap = Marshal.SizeOf(cabecalhoArquivoBitmap)
                _tamanhoCabecalhoBitmap = Marshal.SizeOf(cabecalhoBitmap)
                ' 256 entries of 4 bytes each, since PixelRGB is packed, gives 1024 bytes.
                _tamanhoRgbBitmap = (256 * Marshal.SizeOf(GetType(PixelRGB)))

                ' An upper bound of tamanhoImagem + 1077 gives tamanhoImagem + 1078 bytes: 14 + 40
                ' + 1024 bytes of headers and palette plus the pixels. For a 4x2 image that is 8
                ' pixels, 1086 bytes, with the pixels at offsets 1078 to 1085.
                Dim bufferImagem(tamanhoImagem + 1077) As Byte

                CarregarBufferCabecalhoArquivoBitmap(bufferImagem, cabecalhoArquivoBitmap)
                CarregarBufferCabecalhoBitmap(bufferImagem, cabecalhoBitmap)
                CarregarBufferRgbBitmap(bufferImagem)
                CarregarBufferBytesImagem(bufferImagem, bytesImagem, tamanhoImagem)

                imagem = Image.FromStream(New MemoryStream(bufferImagem))
                ' CarregarBufferBytesImagem copies the pixels last to first. That reverses the row
                ' order, which matches the bottom-up rows of a BMP with positive height, but it
                ' also mirrors each row, and this horizontal flip undoes the mirroring.
                imagem.RotateFlip(RotateFlipType.RotateNoneFlipX)

                Return imagem
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Fills offsets 0 to 13 with the packed file header bytes.
        ''' </summary>
        Private Sub CarregarBufferCabecalhoArquivoBitmap(ByRef bufferImagem As Byte(), cabecalhoArquivoBitmap As CabecalhoArquivoBitmap)

            Dim bytesCabecalhoArquivoBitmap As Byte() = ConverterEstruturaParaByte(cabecalhoArquivoBitmap)

            For i = 0 To _tamanhoCabecalhoArquivoBitmap - 1

                bufferImagem(i) = bytesCabecalhoArquivoBitmap(i)

            Next
        End Sub

        ''' <summary>
        ''' Writes the info header right after the file header, at offsets 14 to 53, while j walks
        ''' the source bytes from 0.
        ''' </summary>
        Private Sub CarregarBufferCabecalhoBitmap(ByRef bufferImagem As Byte(), cabecalhoBitmap As CabecalhoBitmap)

            Dim bytesCabecalhoBitmap As Byte() = ConverterEstruturaParaByte(cabecalhoBitmap)
            Dim j = 0

            For i = _tamanhoCabecalhoArquivoBitmap To _tamanhoCabecalhoArquivoBitmap + _tamanhoCabecalhoBitmap - 1

                bufferImagem(i) = bytesCabecalhoBitmap(j)
                j += 1

            Next
        End Sub

        ''' <summary>
        ''' Builds a grey ramp at offsets 54 to 1077, where entry k has blue, green and red all
        ''' equal to k and a zero reserved byte, so pixel value k shows as grey level k. Stepping by
        ''' 4 over 1024 bytes gives 256 entries, so valor runs from 0 to 255 and always fits in a
        ''' Byte.
        ''' </summary>
        Private Sub CarregarBufferRgbBitmap(ByRef bufferImagem As Byte())

            Dim inicio = _tamanhoCabecalhoArquivoBitmap + _tamanhoCabecalhoBitmap
            Dim fim = _tamanhoRgbBitmap + _tamanhoCabecalhoArquivoBitmap + _tamanhoCabecalhoBitmap - 1
            Dim valor = 0

            For i = inicio To fim Step 4

                bufferImagem(i) = CType(valor, Byte)
                bufferImagem(i + 1) = CType(valor, Byte)
                bufferImagem(i + 2) = CType(valor, Byte)
                bufferImagem(i + 3) = 0
                valor += 1

            Next
        End Sub

        ''' <summary>
        ''' Pixels start at offset 1078 and are taken from the source last to first: with 8 pixels,
        ''' bytesImagem(7) lands at 1078 and bytesImagem(0) at 1085.
        ''' </summary>
        Private Sub CarregarBufferBytesImagem(ByRef bufferImagem As Byte(), bytesImagem As Byte(), tamanhoImagem As Integer)

            Dim posicaoAtual = _tamanhoCabecalhoArquivoBitmap + _tamanhoCabecalhoBitmap + _tamanhoRgbBitmap

            For i = tamanhoImagem - 1 To 0 Step -1

                bufferImagem(posicaoAtual) = bytesImagem(i)
                posicaoAtual += 1

            Next
        End Sub

        ''' <summary>
        ''' &amp;H4D42 is stored little-endian as the ASCII signature "BM". bfSize is the whole file
        ''' length, for example 8 + 1078 = 1086 for a 4x2 image, and bfOffBits is the pixel offset.
        ''' The reserved fields stay zero.
        ''' </summary>
        Private Function CriarCabecalhoArquivoBitmap(largura As Integer, altura As Integer) As CabecalhoArquivoBitmap

            Dim resultado As New CabecalhoArquivoBitmap

            resultado.bfType = &H4D42
            resultado.bfSize = CType((largura * altura) + 1078, UInteger)
            resultado.bfOffBits = 1078
            Return resultado
        End Function

        ''' <summary>
        ''' biSize comes from the marshalled size (40 bytes). A positive biHeight means rows are
        ''' stored bottom-up. 8 bits per pixel with 256 used colours selects the palette built in
        ''' CarregarBufferRgbBitmap, compression 0 means uncompressed, and 2834 pixels per metre is
        ''' about 72 dpi.
        ''' </summary>
        Private Function CriarCabecalhoBitmap(largura As Integer, altura As Integer) As CabecalhoBitmap

            Dim resultado As New CabecalhoBitmap

            resultado.biSize = Marshal.SizeOf(resultado)
            resultado.biWidth = largura
            resultado.biHeight = altura
            resultado.biPlanes = 1
            resultado.biBitCount = 8
            resultado.biCompression = 0I
            resultado.biSizeImage = (largura * altura)
            resultado.biXPelsPerMeter = 2834
            resultado.biYPelsPerMeter = 2834
            resultado.biClrUsed = 256
            resultado.biClrImportant = 256
            Return resultado
        End Function

        ''' <summary>
        ''' Marshals the boxed structure to unmanaged memory and copies the bytes back, so the
        ''' structure's layout attributes decide the byte order and size of the result.
        ''' </summary>
        Private Function ConverterEstruturaParaByte(estrutura As Object) As Byte()

            Dim tamanhoEstrutura As Integer = Marshal.SizeOf(estrutura)
            Dim buffer(tamanhoEstrutura - 1) As Byte

            Dim bufferAloc As IntPtr = Marshal.AllocHGlobal(tamanhoEstrutura)
            Marshal.StructureToPtr(estrutura, bufferAloc, False)
            Marshal.Copy(bufferAloc, buffer, 0, tamanhoEstrutura)
            Marshal.FreeHGlobal(bufferAloc)

            Return buffer
        End Function

        ''' <summary>
        ''' Pack:=1 keeps each palette entry at exactly 4 bytes, which the 1024-byte palette size
        ''' relies on.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)>
        Private Structure PixelRGB
            Public rgbBlue As Byte
            Public rgbGreen As Byte
            Public rgbRed As Byte
            Public rgbReserved As Byte
        End Structure

        ''' <summary>
        ''' Has no StructLayout attribute; a VB Structure is sequential by default and these fields
        ''' fall on natural boundaries without padding, so it marshals to 40 bytes.
        ''' </summary>
        Private Structure CabecalhoBitmap
            Public biSize As UInteger
            Public biWidth As Integer
            Public biHeight As Integer
            Public biPlanes As UShort
            Public biBitCount As UShort
            Public biCompression As UInteger
            Public biSizeImage As UInteger
            Public biXPelsPerMeter As Integer
            Public biYPelsPerMeter As Integer
            Public biClrUsed As UInteger
            Public biClrImportant As UInteger
        End Structure

        ''' <summary>
        ''' Pack:=1 is required, because natural alignment would put 2 bytes of padding after bfType
        ''' and make the header 16 bytes instead of 14, which would shift every later offset.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)>
        Private Structure CabecalhoArquivoBitmap
            Public bfType As UShort
            Public bfSize As UInteger
            Public bfReserved1 As UShort
            Public bfReserved2 As UShort
            Public bfOffBits As Integer
        End Structure

    End Class

    ''' <summary>
    ''' Keeps a FastSearch engine in step with the Virdi rows of pessoas_digitais whose person row
    ''' is missing or has an estado other than 3. CarregarDigitais must run before VerificarTemplate
    ''' so that the engine and the dictionary exist.
    ''' </summary>
    Public Class ReconhecimentoRemoto

        Private _bioAPI As UCBioAPI
        Private _exportBioAPI As UCBioAPI.Export
        Private _fastSearch As UCBioAPI.FastSearch
        Private _inicializado As Boolean = False

        ''' <summary>
        ''' _totalDigitaisBanco counts the rows loaded into the engine. _ultimoIdDigital is the
        ''' highest d.id loaded, and 0 means the next load starts from an empty engine.
        ''' </summary>
        Private _totalDigitaisBanco As Integer = 0
        Private _ultimoIdDigital As Integer = 0

        Private _sessao As Sessao
        Private _consultas As Consultas
        ''' <summary>
        ''' Maps d.id, which is also the ID given to AddFIR, to matricula_digital, so a FastSearch
        ''' match can be turned back into a matricula.
        ''' </summary>
        Private _dicionarioBiometrias As Dictionary(Of Integer, String)

        ''' <summary>
        ''' True until the first CarregarDigitais call starts the engine.
        ''' </summary>
        Private _primeiraVezCarregaDigitais As Boolean

        Public Sub New(sessao As Sessao)

            _bioAPI = New UCBioAPI()
            _exportBioAPI = New UCBioAPI.Export(_bioAPI)
            _fastSearch = New UCBioAPI.FastSearch(_bioAPI)
            _sessao = sessao
            _consultas = New Consultas(_sessao)
            _primeiraVezCarregaDigitais = True
        End Sub

        ''' <summary>
        ''' Loads rows in steps. Rows with a d.id above _ultimoIdDigital are appended, and only when
        ''' there are none is the table count compared with _totalDigitaisBanco; a difference forces
        ''' a full reload. For example, with 10 rows loaded and then one deleted and one added, the
        ''' new row is appended (total 11), and the next call finds no new ids, sees a count of 10,
        ''' and clears and reloads everything. Exceptions are logged with GravaErro and not
        ''' rethrown.
        ''' </summary>
        Public Sub CarregarDigitais()

            Dim carregarDigitaisNovamente As Boolean
            Dim quantidadeDigitaisBanco As Integer

            Try

                If (_primeiraVezCarregaDigitais) Then

                    _fastSearch.InitEngine()
                    _primeiraVezCarregaDigitais = False

                End If

                If PrecisaCarregarDigitaisNovamente() Then
                    carregarDigitaisNovamente = True
                Else

                    quantidadeDigitaisBanco = ObterQuantidadeDigitaisBanco()

                    If quantidadeDigitaisBanco <> _totalDigitaisBanco Then

                        carregarDigitaisNovamente = True
                        ' Setting both counters to zero makes the block below clear the engine and
                        ' the dictionary and reload from id 0.
                        _ultimoIdDigital = 0
                        _totalDigitaisBanco = 0

                    End If
                End If

                If carregarDigitaisNovamente Then

                    ' Also true on the very first load, which is where the dictionary is first
                    ' created.
                    If _ultimoIdDigital = 0 Then

                        _fastSearch.ClearDB()
                        _dicionarioBiometrias = New Dictionary(Of Integer, String)

                    End If

                    PreencherListaDigitaisFastSearch()

                End If

                _inicializado = True

            Catch ex As Exception
                GravaErro(_sessao, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Turns a raw Virdi-format template into a verify-purpose FIR and searches the engine
        ''' filled by CarregarDigitais, passing a fixed 5 as the second Identify argument. On return
        ''' code 0 the matched fpInfo.ID is looked up in _dicionarioBiometrias and its matricula is
        ''' returned; any other code gives "0".
        ''' </summary>
        Public Function VerificarTemplate(template As Byte()) As String

            Dim hfir As New HFIR
            _exportBioAPI.TemplateToFIR(template, TEMPLATE_TYPE.TEMPLATE_TYPE_VIRDI, FIR_PURPOSE.VERIFY, hfir)

            Dim fpInfo As FP_INFO
            Dim informacaoCallBack As New CALLBACK_INFO_0
            informacaoCallBack.CallBackFunction = AddressOf CallBack
            Dim ret As UInteger
            fpInfo = New FP_INFO()

            ret = _fastSearch.Identify(hfir, 5, fpInfo, informacaoCallBack)

            If ret = 0 Then
                Return _dicionarioBiometrias(fpInfo.ID).ToString
            Else
                Return "0"
            End If

        End Function

        ''' <summary>
        ''' True when at least one qualifying row has an id above the last one loaded. It uses the
        ''' same filter as the count and list queries, so all three see the same rows.
        ''' </summary>
        Private Function PrecisaCarregarDigitaisNovamente() As Boolean

            Dim sql As New StringBuilder

            sql.Append("select d.id ")
            sql.Append("from pessoas_digitais d ")
            sql.Append("left join pessoas p on d.pessoa_id = p.id ")
            sql.Append("where (p.estado IS NULL OR p.estado <> ")
            sql.Append(3)
            sql.Append(") and d.tipo_biometria = ")
            sql.Append(CShort(ScannersDigitais.TiposBiometrias.Virdi))
            sql.Append(" and d.id > ")
            sql.Append(_ultimoIdDigital)

            Return _consultas.TemRegistros(sql.ToString, 0)

        End Function

        ''' <summary>
        ''' Counts every qualifying row whatever its id; a DBNull count is read as 0.
        ''' </summary>
        Private Function ObterQuantidadeDigitaisBanco() As Integer

            Dim sql As New StringBuilder

            sql.Append("select count(d.id) as quantidade_digitais ")
            sql.Append("from pessoas_digitais d ")
            sql.Append("left join pessoas p on d.pessoa_id = p.id ")
            sql.Append("where (p.estado IS NULL OR p.estado <> ")
            sql.Append(3)
            sql.Append(") and d.tipo_biometria = ")
            sql.Append(CShort(ScannersDigitais.TiposBiometrias.Virdi))

            Using tabela = _consultas.RetornaTabela(sql.ToString, 0, False)
                Return If(tabela.Rows(0)("quantidade_digitais") Is DBNull.Value, 0, CInt(tabela.Rows(0)("quantidade_digitais")))
            End Using

        End Function

        ''' <summary>
        ''' The template column holds the UTF-16 bytes of a text-encoded FIR, the same encoding
        ''' ObterBytesTemplate produces, so it is decoded with Encoding.Unicode and marked as wide.
        ''' Rows arrive ordered by id, so _ultimoIdDigital ends at the highest id added.
        ''' </summary>
        Private Sub PreencherListaDigitaisFastSearch()

            Dim tplTexto As New FIR_TEXTENCODE
            Dim digitais As FP_INFO() = Nothing

            Using tabela = ObterListaDigitaisBanco()

                For Each registro As DataRow In tabela.Rows

                    tplTexto.TextFIR = Encoding.Unicode.GetString(CType(registro("template"), Byte()))
                    tplTexto.IsWideChar = True

                    _dicionarioBiometrias.Add(CInt(registro("id")), registro("matricula_digital").ToString)
                    _fastSearch.AddFIR(tplTexto, CUInt(registro("id")), digitais)

                    _ultimoIdDigital = CInt(registro("id"))
                    _totalDigitaisBanco += 1

                Next
            End Using
        End Sub

        ''' <summary>
        ''' Ordering by d.id lets PreencherListaDigitaisFastSearch take the last row's id as the new
        ''' highest loaded id.
        ''' </summary>
        Private Function ObterListaDigitaisBanco() As DataTable

            Dim sql As New StringBuilder

            sql.Append("select d.id, d.matricula_digital, d.template ")
            sql.Append("from pessoas_digitais d ")
            sql.Append("left join pessoas p on d.pessoa_id = p.id ")
            sql.Append("where (p.estado IS NULL OR p.estado <> ")
            sql.Append(3)
            sql.Append(") and d.tipo_biometria = ")
            sql.Append(CShort(ScannersDigitais.TiposBiometrias.Virdi))
            sql.Append(" and d.id > ")
            sql.Append(_ultimoIdDigital)
            sql.Append(" order by d.id")

            Return _consultas.RetornaTabela(sql.ToString, 0, False)

        End Function

        ''' <summary>
        ''' Passed to Identify as its callback; it ignores its arguments and returns 0 on every
        ''' call.
        ''' </summary>
        Private Function CallBack(ByRef pParam0 As CALLBACK_PARAM_0, pUserParam As IntPtr) As UInteger
            Return 0
        End Function

    End Class

    ''' <summary>
    ''' Opens the first scanner and captures once; when templateDigitalComparar is given, the
    ''' capture must match it before any data is taken, and a mismatch returns the mismatch message
    ''' with no template. If opening fails, the method returns before the Try and no close is tried;
    ''' otherwise the Finally closes the device even after an exception.
    ''' </summary>
    Public Function CapturarBiometria(Optional templateDigitalComparar As Byte() = Nothing) As TemplateScanner

        Dim retorno As TemplateScanner = InicializarComunicacao()

        If retorno.Falha Then
            Return retorno
        End If

        Try

            Dim digitalCapturada As New HFIR
            Dim digitalComImagem As New HFIR

            retorno = CapturarUmaDigital(digitalCapturada, digitalComImagem)

            If Not retorno.Falha Then

                If templateDigitalComparar IsNot Nothing Then
                    retorno = CompararDigitais(digitalCapturada, templateDigitalComparar)
                End If

                If Not retorno.Falha Then
                    ExtrairDadosTemplate(digitalCapturada, digitalComImagem, retorno)
                End If
            End If

        Catch ex As Exception

            retorno.Falha = True
            retorno.MensagemFalha = _sessao.TraduzPalavra("Houve um erro inesperado", False, False) & " " & _sessao.TraduzPalavra("ao comunicar com o scanner", False, False)

        Finally
            FinalizarHamster(_hamsters(0))
        End Try

        Return retorno

    End Function

    ''' <summary>
    ''' Returns the instance held in the field rather than a copy; a caller's changes to it reach
    ''' the device only through SalvarConfiguracoes.
    ''' </summary>
    Public Function RetornarConfiguracoes() As Configuracoes

        Return _configuracoes

    End Function

    ''' <summary>
    ''' Only the device receives these values; _configuracoes keeps the instance it already had.
    ''' </summary>
    Public Sub SalvarConfiguracoes(configuracoes As Configuracoes)

        _ucBioApi.SetInitInfo(TransformarDadosConfiguracao(configuracoes))

    End Sub

    ''' <summary>
    ''' The configuration is read and adjusted here, so the session settings are applied to the
    ''' device before any capture.
    ''' </summary>
    Public Sub New(sessao As Sessao)

        _sessao = sessao
        _ucBioApi = New UCBioAPI()
        _exportacao = New UCBioAPI.Export(_ucBioApi)
        _hamsters = New List(Of Hamster)
        _configuracoes = New Configuracoes()
        CarregarConfiguracoes()

    End Sub

    ''' <summary>
    ''' Captures with identify purpose and the TimeoutPadrao setting; the second handle receives the
    ''' audit data that carries the image. Any non-zero return, not only a timeout, is reported with
    ''' the timeout message.
    ''' </summary>
    Private Function CapturarUmaDigital(ByRef digitalCapturada As HFIR, ByRef digitalComImagem As HFIR) As TemplateScanner

        Dim wndOption As WINDOW_OPTION
        Dim retorno As New TemplateScanner

        wndOption = New WINDOW_OPTION()
        wndOption.WindowStyle = UCBioAPI.SHOW_TRACE_MESSAGE

        ' Capture
        If _ucBioApi.Capture(FIR_PURPOSE.IDENTIFY, digitalCapturada, _configuracoes.TimeoutPadrao, digitalComImagem, wndOption) <> 0 Then
            retorno.Falha = True
            retorno.MensagemFalha = _sessao.TraduzPalavra("Tempo de captura excedido", False, False)
        End If

        Return retorno

    End Function

    ''' <summary>
    ''' Both sides become text-encoded FIRs: the captured handle through the SDK, and the stored
    ''' bytes through UTF-16 decoding, which reverses ObterBytesTemplate.
    ''' </summary>
    Private Function CompararDigitais(digital As HFIR, templateDigitalComparar As Byte()) As TemplateScanner

        Dim retorno As New TemplateScanner
        Dim compareResult As Boolean
        _ucBioApi.VerifyMatch(ObterTextEncode(digital), ObterTextEncode(templateDigitalComparar), compareResult, New FIR_PAYLOAD())

        If Not compareResult Then
            retorno.Falha = True
            retorno.MensagemFalha = _sessao.TraduzPalavra("Digital não é semelhante à última informada", False, False)
        End If

        Return retorno

    End Function

    ''' <summary>
    ''' template is passed ByRef but only its properties are set. ObterBytesImagem and
    ''' ObterImagemTemplate each export the audit data again on their own.
    ''' </summary>
    Private Sub ExtrairDadosTemplate(digitalCapturada As HFIR, digitalComImagem As HFIR, ByRef template As TemplateScanner)

        template.Qualidade = ObterQualidadeTemplate(digitalCapturada)
        template.Template = ObterBytesTemplate(digitalCapturada)
        template.BytesImagem = ObterBytesImagem(digitalComImagem)
        template.Imagem = ObterImagemTemplate(digitalComImagem)

    End Sub

    ''' <summary>
    ''' Runs only when GetInitInfo returns 0; otherwise _configuracoes stays the constructor's empty
    ''' instance and nothing is written to the device. The device values are kept except the
    ''' template format, the enroll security level and the capture count, which come from code and
    ''' session settings before the result is written back.
    ''' </summary>
    Private Sub CarregarConfiguracoes()

        Dim dadosHamster As INIT_INFO_0

        If _ucBioApi.GetInitInfo(dadosHamster) = 0 Then

            _configuracoes = TransformarDadosConfiguracao(dadosHamster)

            _configuracoes.FormatoTemplate = ObterFormatoTemplate()
            _configuracoes.NivelSegurancaCaptura = ObterNivelSegurancaCaptura()
            _configuracoes.QuantidadeCapturasNecessarias = ObterQuantidadeCapturasNecessarias()

            ' Atribui configurações no Scanner
            _ucBioApi.SetInitInfo(TransformarDadosConfiguracao(_configuracoes))

        End If

    End Sub

#Region "Captura e comparação"

    ''' <summary>
    ''' Reverse of ObterBytesTemplate: the stored bytes are read as UTF-16 text.
    ''' </summary>
    Private Function ObterTextEncode(bytesTemplate As Byte()) As FIR_TEXTENCODE
        Dim hFirTextEncode = New FIR_TEXTENCODE
        hFirTextEncode.TextFIR = Encoding.Unicode.GetString(bytesTemplate)
        hFirTextEncode.IsWideChar = True
        Return hFirTextEncode
    End Function

    Private Function ObterTextEncode(digital As HFIR) As FIR_TEXTENCODE
        Dim hFirTextEncode = New FIR_TEXTENCODE
        _ucBioApi.GetTextFIRFromHandle(digital, hFirTextEncode, True)
        Return hFirTextEncode
    End Function

    ''' <summary>
    ''' The quality score is read from the header of the FIR behind the handle.
    ''' </summary>
    Private Function ObterQualidadeTemplate(digital As HFIR) As Integer

        Dim fir = New FIR()
        _ucBioApi.GetFIRFromHandle(digital, fir)
        Return fir.Header.Quality

    End Function

    ''' <summary>
    ''' Stores the text FIR as UTF-16 bytes, two per character, the form that
    ''' PreencherListaDigitaisFastSearch and ObterTextEncode decode.
    ''' </summary>
    Private Function ObterBytesTemplate(digital As HFIR) As Byte()

        Dim hFirTexEncode = New FIR_TEXTENCODE()
        _ucBioApi.GetTextFIRFromHandle(digital, hFirTexEncode, True)
        Return Encoding.Unicode.GetBytes(hFirTexEncode.TextFIR)

    End Function

    ''' <summary>
    ''' Uses only the first audit record and its first image.
    ''' </summary>
    Private Function ObterBytesImagem(digitalComImagem As HFIR) As Byte()

        Dim dadosImagemDigital = ObterDadosImagemDigital(digitalComImagem)
        Return dadosImagemDigital.AuditData(0).Image(0).Data

    End Function

    Private Function ObterImagemTemplate(digitalComImagem As HFIR) As Image

        Dim dadosImagemDigital = ObterDadosImagemDigital(digitalComImagem)
        Return New GeracaoImagemDigital().GerarImagem(dadosImagemDigital.AuditData(0).Image(0).Data, CType(dadosImagemDigital.ImageWidth, Integer), CType(dadosImagemDigital.ImageHeight, Integer))

    End Function

    ''' <summary>
    ''' Exports the audit handle from Capture into image records together with the image width and
    ''' height.
    ''' </summary>
    Private Function ObterDadosImagemDigital(digital As HFIR) As UCBioAPI.Export.EXPORT_AUDIT_DATA

        Dim dadosAuditoria As UCBioAPI.Export.EXPORT_AUDIT_DATA
        Dim inputFir = New INPUT_FIR()

        inputFir.Form = INPUT_FIR_FORM.HANDLE
        inputFir.InputFIR.FIRinBSP = digital

        dadosAuditoria = New UCBioAPI.Export.EXPORT_AUDIT_DATA()
        _exportacao.AuditFIRToImage(inputFir, dadosAuditoria)
        Return dadosAuditoria

    End Function

#End Region

#Region "Configurações"
    ''' <summary>
    ''' A fixed 0 that replaces the device's template format in CarregarConfiguracoes.
    ''' </summary>
    Private Function ObterFormatoTemplate() As UInteger
        Return 0
    End Function

    ''' <summary>
    ''' Reads "Virdi_Nivel_Seguranca" and falls back to "5" when it is empty; text that is not a
    ''' valid UInteger makes the conversion throw.
    ''' </summary>
    Private Function ObterNivelSegurancaCaptura() As UInteger

        Dim nivelSegurancaCaptura = _sessao.LerConfig("Virdi_Nivel_Seguranca")

        If nivelSegurancaCaptura = String.Empty Then
            nivelSegurancaCaptura = "5"
        End If

        Return CType(nivelSegurancaCaptura, UInteger)

    End Function

    ''' <summary>
    ''' Same pattern for "Virdi_Minimo_Captura", which falls back to "2".
    ''' </summary>
    Private Function ObterQuantidadeCapturasNecessarias() As UInteger

        Dim minimoCaptura = _sessao.LerConfig("Virdi_Minimo_Captura")

        If minimoCaptura = String.Empty Then
            minimoCaptura = "2"
        End If

        Return CType(minimoCaptura, UInteger)

    End Function

#End Region

#Region "Inicialização Hamster"

    ''' <summary>
    ''' An enumeration failure is returned as it is; otherwise the result is that of opening
    ''' _hamsters(0).
    ''' </summary>
    Private Function InicializarComunicacao() As TemplateScanner

        Dim retornoInicializarComunicacao As New TemplateScanner
        retornoInicializarComunicacao = CarregarHamsters()
        If retornoInicializarComunicacao.Falha Then
            Return retornoInicializarComunicacao
        End If

        Return InicializarHamster(_hamsters(0))

    End Function

    ''' <summary>
    ''' Fails when EnumerateDevice returns a non-zero code or reports no device. Each ID is NameID
    ''' plus Instance shifted left 8 bits: NameID 2 with Instance 1 gives 2 + 256 = 258. Because the
    ''' count is at least 1 here, the loop bound maxDeviceCount - 1 cannot go negative.
    ''' </summary>
    Private Function CarregarHamsters() As ScannersDigitais.TemplateScanner

        Dim nsiDeviceID() As Short = New Short() {}
        Dim deviceList() As DEVICE_INFO_EX = New DEVICE_INFO_EX() {}
        Dim maxDeviceCount As UInteger
        Dim retornoAchaHamsters As New TemplateScanner

        If _ucBioApi.EnumerateDevice(maxDeviceCount, nsiDeviceID, deviceList) <> 0 OrElse maxDeviceCount < 1 Then
            retornoAchaHamsters.Falha = True
            retornoAchaHamsters.MensagemFalha = _sessao.TraduzPalavra("Não foi possível inicializar comunicação com o scanner", False, False)
        Else
            For i As Integer = 0 To CInt(maxDeviceCount - 1L)
                _hamsters.Add(New Hamster With {
                                  .ID = CType(deviceList(i).NameID + (deviceList(i).Instance << 8), Short),
                                  .Nome = deviceList(i).Name,
                                  .Descricao = deviceList(i).Description})
            Next
        End If

        Return retornoAchaHamsters

    End Function

    ''' <summary>
    ''' A non-zero result from OpenDevice becomes a failure with the translated message.
    ''' </summary>
    Private Function InicializarHamster(hamster As Hamster) As TemplateScanner

        Dim descricaoFalha As New TemplateScanner

        If _ucBioApi.OpenDevice(hamster.ID) <> 0 Then
            descricaoFalha.Falha = True
            descricaoFalha.MensagemFalha = _sessao.TraduzPalavra("Não foi possível inicializar comunicação com o scanner", False, False)
        End If

        Return descricaoFalha

    End Function

    ''' <summary>
    ''' Closes the device using the same packed ID that was used to open it.
    ''' </summary>
    Private Sub FinalizarHamster(hamster As Hamster)

        _ucBioApi.CloseDevice(hamster.ID)

    End Sub

#End Region

#Region "Transformar Configurações"

    ''' <summary>
    ''' Copies the device's init info into a new Configuracoes, field by field.
    ''' </summary>
    Private Function TransformarDadosConfiguracao(dadosHamster As INIT_INFO_0) As Configuracoes

        Dim config As New Configuracoes
        config.NumeroMaximoDedosPorCaptura = dadosHamster.MaxFingersForEnroll
        config.QuantidadeCapturasNecessarias = dadosHamster.NecessaryEnrollNum
        config.QuantidadeExemplosPorDedo = dadosHamster.SamplesPerFinger
        config.TimeoutPadrao = CType(dadosHamster.DefaultTimeout, Integer)
        config.NivelSegurancaCaptura = dadosHamster.SecurityLevelForEnroll
        config.NivelSegurancaVerificacao = dadosHamster.SecurityLevelForVerify
        config.NivelSegurancaIdentificacao = dadosHamster.SecurityLevelForIdentify
        config.FormatoTemplate = dadosHamster.TemplateFormat
        Return config

    End Function

    ''' <summary>
    ''' Reverse mapping for SetInitInfo; StructureType is always set to 0.
    ''' </summary>
    Private Function TransformarDadosConfiguracao(dadosHamster As Configuracoes) As INIT_INFO_0

        Dim config As New INIT_INFO_0
        With config
            .StructureType = (0)
            .MaxFingersForEnroll = dadosHamster.NumeroMaximoDedosPorCaptura
            .NecessaryEnrollNum = dadosHamster.QuantidadeCapturasNecessarias
            .SamplesPerFinger = dadosHamster.QuantidadeExemplosPorDedo
            .DefaultTimeout = CType(dadosHamster.TimeoutPadrao, UInt32)
            .SecurityLevelForEnroll = CType(dadosHamster.NivelSegurancaCaptura, UInt32)
            .SecurityLevelForVerify = CType(dadosHamster.NivelSegurancaVerificacao, UInt32)
            .SecurityLevelForIdentify = CType(dadosHamster.NivelSegurancaIdentificacao, UInt32)
            .TemplateFormat = dadosHamster.FormatoTemplate
        End With

        Return config

    End Function

#End Region

End Class
