''' <summary>
''' A host program as it uses the library: it shows the export dialog, then the backup dialog.
''' </summary>
Module Program
    Sub Main()
        Using Exportar As New DordeVan.DordeVan02()
            Exportar.ShowDialog()
        End Using
        Using Copia As New DordeVan.DordeVan03()
            Copia.ShowDialog()
        End Using
    End Sub
End Module
