Imports Microsoft.Office.Interop

Public Module TemplateFunctions

    ''' <summary>
    ''' Compares only the file name of each loaded template, not its path, and ignores case. Returns
    ''' True at the first match.
    ''' </summary>
    Public Function TradosInstalled() As Boolean

        ' see what version of Trados is installed, but checking the normal.dot for the template
        For Each aTemplate In CurApp.Templates
            ' version 4.x (tw4win.dot), version 3.x (tw4win97.dot), version 2.x (tw4win2k.dot),
            ' version 5.x (trados5.dot), version 6.x (trados6.dot), version 7.x (trados7.dot), version 8.x (trados8.dot)
            If LCase(aTemplate.Name) = "tw4win.dot" Or _
               LCase(aTemplate.Name) = "tw4win97.dot" Or _
               LCase(aTemplate.Name) = "tw4win2k.dot" Or _
               LCase(aTemplate.Name) = "trados5.dot" Or _
               LCase(aTemplate.Name) = "trados6.dot" Or _
               LCase(aTemplate.Name) = "trados7.dot" Or _
               LCase(aTemplate.Name) = "trados8.dot" Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Same case-insensitive file name check, for wordfast.dot.
    ''' </summary>
    Public Function WordFastInstalled() As Boolean

        ' see if Wordfast is installed
        For Each aTemplate In CurApp.Templates
            ' wordfast.dot
            If LCase(aTemplate.Name) = "wordfast.dot" Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Same case-insensitive file name check, for metatexis.dot.
    ''' </summary>
    Public Function MetatexisInstalled() As Boolean

        ' see if Metatexis is installed
        For Each aTemplate In CurApp.Templates
            ' "Metatexis.dot"
            If LCase(aTemplate.Name) = "metatexis.dot" Then
                Return True
            End If
        Next

        Return False

    End Function

End Module
