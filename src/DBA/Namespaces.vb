Namespace Global.Galnelia.DBA

    ' Namespaces that some files import. Nothing of theirs is used, so they are empty.
    Namespace Firebird
    End Namespace

    Namespace TabelasBasicas
    End Namespace

End Namespace
