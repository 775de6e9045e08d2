Namespace Global.Galnelia.DBA

    ''' <summary>
    ''' Type of a value given to Insere_Campo, Insere_Where or Insere_Parametro. The names are
    ''' aliases of six kinds, and all the names of a kind share its value: text 0, integer 1,
    ''' boolean 2, date and time 3, floating point 4, binary 5. The value is what is stored in
    ''' rel_personalizados_parametros.tipo, so these numbers must not change.
    ''' </summary>
    Public Enum TiposCampos As Byte
        ''' <summary>Text (String parameter). The default of the two-argument Insere_Campo.</summary>
        Texto = 0
        [String] = Texto
        Varchar = Texto
        VChar = Texto
        db_text = Texto
        Txt = Texto
        StringTexto = Texto
        dbtexto = Texto
        Text = Texto

        ''' <summary>Integer: Int32, or Int64 when the value does not fit.</summary>
        Int = 1
        Numero = Int
        Inteiro = Int
        dbinteiro = Int
        Int32 = Int
        Int1 = Int
        db_int = Int
        Numerico = Int

        ''' <summary>Boolean.</summary>
        [Boolean] = 2
        Bool = [Boolean]
        Logico = [Boolean]
        dbbooleano = [Boolean]
        db_bool = [Boolean]
        Boleano = [Boolean]
        Booleano = [Boolean]

        ''' <summary>Date with its time, to the whole second.</summary>
        Data = 3
        db_datetime = Data
        DateTime = Data
        dbdata = Data
        Data_Hora = Data
        DataHora = Data

        ''' <summary>Floating point (Double).</summary>
        Flutuante = 4
        [Decimal] = Flutuante

        ''' <summary>Binary (Byte()).</summary>
        Binario = 5
    End Enum

End Namespace
