' A private severity scale for SQL validation previews, ordered by rising integer value.
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    Private Enum SeveridadValidacionSqlPreview
        Info = 0
        Warn = 1
        ErrorCritico = 2
    End Enum

End Class
