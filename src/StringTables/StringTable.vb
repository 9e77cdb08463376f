Namespace StringTables
    ''' <summary>
    ''' Each function returns a fixed text made of the number in its own name between square
    ''' brackets, so GetString23 gives "[23]". The closing bracket means no value occurs inside
    ''' another; for instance "[2]" is not found within "[23]", so a search for one of them never
    ''' hits a longer one.
    ''' </summary>
    Friend Class StringTable
        Public Shared Function GetString2() As String
            Return "[2]"
        End Function
        ''' <summary>
        ''' LinkRecord.DefinedName returns this "[12]" when CellRef is a cell address such as B2,
        ''' and the cell text itself when it is a defined name; an empty CellRef gives an empty
        ''' string, not this value, so callers testing for "no defined name" must compare against
        ''' this function and also handle the empty case.
        ''' </summary>
        Public Shared Function GetString12() As String
            Return "[12]"
        End Function
        Public Shared Function GetString14() As String
            Return "[14]"
        End Function
        ''' <summary>
        ''' LinkRecord.TableName joins workbook and sheet with "[23]", so workbook a.xlsx and sheet
        ''' S give a.xlsx[23]S. Its setter finds the last "[23]" with InStrRev, here at position 7,
        ''' keeps the 6 characters before it as the workbook and takes the sheet from position 7 + 4
        ''' = 11, giving S back. A text without "[23]" becomes the workbook with an empty sheet. The
        ''' setter uses the length of this value, so a longer or shorter text still splits
        ''' correctly.
        ''' </summary>
        Public Shared Function GetString23() As String
            Return "[23]"
        End Function
        ''' <summary>
        ''' LinkRecord.GetReference puts "[24]" between table name and cell, so a.xlsx, sheet S and
        ''' cell B2 give a.xlsx[23]S[24]B2. With an empty workbook the table name is empty and the
        ''' text would start with "[24]", while getString gives an empty string in that case.
        ''' Changing "[23]" or "[24]" changes every reference text built from now on, and texts
        ''' built with the old values no longer split the same way.
        ''' </summary>
        Public Shared Function GetString24() As String
            Return "[24]"
        End Function
        Public Shared Function GetString25() As String
            Return "[25]"
        End Function
        Public Shared Function GetString26() As String
            Return "[26]"
        End Function
        Public Shared Function GetString27() As String
            Return "[27]"
        End Function
        Public Shared Function GetString28() As String
            Return "[28]"
        End Function
        Public Shared Function GetString29() As String
            Return "[29]"
        End Function
        Public Shared Function GetString30() As String
            Return "[30]"
        End Function
        Public Shared Function GetString31() As String
            Return "[31]"
        End Function
        Public Shared Function GetString32() As String
            Return "[32]"
        End Function
        Public Shared Function GetString33() As String
            Return "[33]"
        End Function
        Public Shared Function GetString34() As String
            Return "[34]"
        End Function
        Public Shared Function GetString35() As String
            Return "[35]"
        End Function
        Public Shared Function GetString36() As String
            Return "[36]"
        End Function
        Public Shared Function GetString37() As String
            Return "[37]"
        End Function
        Public Shared Function GetString38() As String
            Return "[38]"
        End Function
        Public Shared Function GetString39() As String
            Return "[39]"
        End Function
        Public Shared Function GetString40() As String
            Return "[40]"
        End Function
        ''' <summary>
        ''' The numbers jump from 40 to 49 here and have further gaps below; only the numbers listed
        ''' in this class have a function, so a caller must use one of these exact names.
        ''' </summary>
        Public Shared Function GetString49() As String
            Return "[49]"
        End Function
        Public Shared Function GetString61() As String
            Return "[61]"
        End Function
        Public Shared Function GetString65() As String
            Return "[65]"
        End Function
        Public Shared Function GetString66() As String
            Return "[66]"
        End Function
        Public Shared Function GetString67() As String
            Return "[67]"
        End Function
        Public Shared Function GetString68() As String
            Return "[68]"
        End Function
        Public Shared Function GetString71() As String
            Return "[71]"
        End Function
        Public Shared Function GetString72() As String
            Return "[72]"
        End Function
        Public Shared Function GetString74() As String
            Return "[74]"
        End Function
        Public Shared Function GetString75() As String
            Return "[75]"
        End Function
        Public Shared Function GetString76() As String
            Return "[76]"
        End Function
        Public Shared Function GetString77() As String
            Return "[77]"
        End Function
        Public Shared Function GetString78() As String
            Return "[78]"
        End Function
        Public Shared Function GetString79() As String
            Return "[79]"
        End Function
        Public Shared Function GetString80() As String
            Return "[80]"
        End Function
        Public Shared Function GetString81() As String
            Return "[81]"
        End Function
        Public Shared Function GetString82() As String
            Return "[82]"
        End Function
        Public Shared Function GetString83() As String
            Return "[83]"
        End Function
        Public Shared Function GetString84() As String
            Return "[84]"
        End Function
        Public Shared Function GetString85() As String
            Return "[85]"
        End Function
        Public Shared Function GetString86() As String
            Return "[86]"
        End Function
        Public Shared Function GetString87() As String
            Return "[87]"
        End Function
        Public Shared Function GetString88() As String
            Return "[88]"
        End Function
        Public Shared Function GetString89() As String
            Return "[89]"
        End Function
        Public Shared Function GetString90() As String
            Return "[90]"
        End Function
        Public Shared Function GetString91() As String
            Return "[91]"
        End Function
        Public Shared Function GetString92() As String
            Return "[92]"
        End Function
        Public Shared Function GetString93() As String
            Return "[93]"
        End Function
        Public Shared Function GetString94() As String
            Return "[94]"
        End Function
        Public Shared Function GetString96() As String
            Return "[96]"
        End Function
        Public Shared Function GetString102() As String
            Return "[102]"
        End Function
        Public Shared Function GetString103() As String
            Return "[103]"
        End Function
        Public Shared Function GetString106() As String
            Return "[106]"
        End Function
        Public Shared Function GetString109() As String
            Return "[109]"
        End Function
        Public Shared Function GetString110() As String
            Return "[110]"
        End Function
        Public Shared Function GetString114() As String
            Return "[114]"
        End Function
        Public Shared Function GetString115() As String
            Return "[115]"
        End Function
        Public Shared Function GetString116() As String
            Return "[116]"
        End Function
        Public Shared Function GetString117() As String
            Return "[117]"
        End Function
        Public Shared Function GetString120() As String
            Return "[120]"
        End Function
        Public Shared Function GetString127() As String
            Return "[127]"
        End Function
        Public Shared Function GetString134() As String
            Return "[134]"
        End Function
        Public Shared Function GetString135() As String
            Return "[135]"
        End Function
        Public Shared Function GetString138() As String
            Return "[138]"
        End Function
        Public Shared Function GetString139() As String
            Return "[139]"
        End Function
        Public Shared Function GetString140() As String
            Return "[140]"
        End Function
        Public Shared Function GetString141() As String
            Return "[141]"
        End Function
        Public Shared Function GetString147() As String
            Return "[147]"
        End Function
        Public Shared Function GetString149() As String
            Return "[149]"
        End Function
        Public Shared Function GetString151() As String
            Return "[151]"
        End Function
        Public Shared Function GetString153() As String
            Return "[153]"
        End Function
        Public Shared Function GetString154() As String
            Return "[154]"
        End Function
        Public Shared Function GetString155() As String
            Return "[155]"
        End Function
        Public Shared Function GetString156() As String
            Return "[156]"
        End Function
        Public Shared Function GetString171() As String
            Return "[171]"
        End Function
    End Class
End Namespace
