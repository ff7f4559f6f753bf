' Releases COM objects of Word, Excel, Outlook and Acrobat through one overload per interop type,
' each passing its ByRef variable on to releaseComObjectBasis. The compiler picks the overload
' from the variable's static type, so callers use the single name releaseComObject for every
' supported object. Each overload catches its own exceptions and reports them through showError,
' so a failed release never reaches the caller.
Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem

Public Module ModulCOM
  ''' <summary>
  ''' The variable is passed ByRef, so whatever releaseComObjectBasis does to the reference also
  ''' reaches the caller's variable.
  ''' </summary>
  Public Sub releaseComObject(ByRef wordApp As Word.Application)
    Try
      releaseComObjectBasis(wordApp)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef wordDoku As Word.Document)
    Try
      releaseComObjectBasis(wordDoku)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef wordDlg As Word.Dialog)
    Try
      releaseComObjectBasis(wordDlg)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef wordSection As Word.Section)
    Try
      releaseComObjectBasis(wordSection)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  ''' <summary>
  ''' The Excel overloads cover the application, workbook, worksheet, range and dialog types, and
  ''' follow the same pattern as the Word ones.
  ''' </summary>
  Public Sub releaseComObject(ByRef excelApp As Excel.Application)
    Try
      releaseComObjectBasis(excelApp)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef excelBook As Excel.Workbook)
    Try
      releaseComObjectBasis(excelBook)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef excelSheet As Excel.Worksheet)
    Try
      releaseComObjectBasis(excelSheet)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef excelRange As Excel.Range)
    Try
      releaseComObjectBasis(excelRange)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub


  Public Sub releaseComObject(ByRef excelDlg As Excel.Dialog)
    Try
      releaseComObjectBasis(excelDlg)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The Outlook application and mail item overloads work the same way as the others.
  ''' </summary>
  Public Sub releaseComObject(ByRef outlookApp As Outlook.Application)
    Try
      releaseComObjectBasis(outlookApp)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  Public Sub releaseComObject(ByRef outlookMail As Outlook.MailItem)
    Try
      releaseComObjectBasis(outlookMail)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The Acrobat overloads take the application and the AV and PD document types, each as its own
  ''' parameter type, so each resolves without a conversion.
  ''' </summary>
  Public Sub releaseComObject(ByRef acrobatApp As Acrobat.AcroApp)
    Try
      releaseComObjectBasis(acrobatApp)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  Public Sub releaseComObject(ByRef acrobatDoku As Acrobat.CAcroAVDoc)
    Try
      releaseComObjectBasis(acrobatDoku)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  Public Sub releaseComObject(ByRef acrobatDoku As Acrobat.CAcroPDDoc)
    Try
      releaseComObjectBasis(acrobatDoku)

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub
End Module
