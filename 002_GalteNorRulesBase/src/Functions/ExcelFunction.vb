' Exposes Excel range lookup as the rule function "excel". ProcessRawParameters checks that the
' first three raw arguments are file, sheet and range strings, and appends an ImportOptions value
' built from the defaults or from three more arguments. Execute unpacks those four values by
' position, takes the translator from its additional arguments, and calls
' ExcelDataCache.RetrieveExcelRange. GenerateCacheKey builds a key from the same four values, and
' Cache returning True lets results be reused under that key.
Imports System.Collections.Generic

Namespace Functions
    Public Class ExcelFunction
        Implements IRuleFunction

        Public ReadOnly Property Cache() As Boolean Implements IRuleFunction.Cache
            Get
                Return True
            End Get
        End Property

        Public Function Execute(ByVal param As IRuleFunctionParameterInfo, ByVal ParamArray additionalParams() As Object) As Object Implements IRuleFunction.Execute
            ' Positions follow ProcessRawParameters: 0 file, 1 sheet, 2 range, 3 options.
            Dim fileName As String = CType(param(0), String)
            Dim sheetName As String = CType(param(1), String)
            Dim range As String = CType(param(2), String)
            ' The translator must be the first additional argument.
            Dim translator As GalteNor.RulesBase.Translation.iTranslator = CType(additionalParams(0), GalteNor.RulesBase.Translation.iTranslator)
            Dim importOptionsObj As Object
            importOptionsObj = param(3)
            Dim importOptions As ExcelDataCache.ImportOptions
            If importOptionsObj Is Nothing Then
                ' A missing options value becomes the zeroed structure, not DefaultImportSettings.
                importOptions = New ExcelDataCache.ImportOptions()
            Else
                importOptions = CType(importOptionsObj, ExcelDataCache.ImportOptions)
            End If
            Return ExcelDataCache.RetrieveExcelRange(fileName, sheetName, range, translator, importOptions)
        End Function

        ''' <summary>
        ''' The options are part of the key, so the same file, sheet and range read with other
        ''' options are cached apart. The parts are written as a reference, so no two requests
        ''' share a key. For example, "a.xls", "S", "A1:A3" with the zeroed default gives
        ''' "[a.xls]S!A1:A3|FalseFalseImportAsIs".
        ''' </summary>
        Public Function GenerateCacheKey(ByVal param As IRuleFunctionParameterInfo) As String Implements IRuleFunction.GenerateCacheKey
            Dim options As ExcelDataCache.ImportOptions = CType(param(3), ExcelDataCache.ImportOptions)
            Return "[" + CStr(param(0)) + "]" + CStr(param(1)) + "!" + CStr(param(2)) + "|" + CStr(options.ReplaceOperators) + CStr(options.TreatStringCellsAsVariables) + options.BlankCellProcessing.ToString
        End Function

        Public ReadOnly Property Name() As String Implements IRuleFunction.Name
            Get
                Return "excel"
            End Get
        End Property

        Public Function ProcessRawParameters(ByVal params() As Object) As IRuleFunctionParameterInfo Implements IRuleFunction.ProcessRawParameters
            Dim allParams As New List(Of Object)()
            If Not (TypeOf params(0) Is String AndAlso TypeOf params(1) Is String AndAlso TypeOf params(2) Is String) Then
                ' Returning Nothing rejects the call when any of the first three arguments is not
                ' a string.
                Return Nothing
            Else
                allParams.Add(CType(params(0), String))
                allParams.Add(CType(params(1), String))
                allParams.Add(CType(params(2), String))
                ' A copy of the defaults, so the overrides below do not change
                ' DefaultImportSettings.
                Dim options As ExcelDataCache.ImportOptions = ExcelDataCache.DefaultImportSettings
                ' With more than three arguments, items 3, 4 and 5 are all read; item 5 is parsed
                ' as an enum name or number, so "Skip" and "2" select the same option.
                If params.Length > 3 Then
                    options.ReplaceOperators = CType(params(3), Boolean)
                    options.TreatStringCellsAsVariables = CType(params(4), Boolean)
                    options.BlankCellProcessing = CType([Enum].Parse(GetType(ExcelDataCache.ImportOptions.BlankCellProcessingOptions), params(5).ToString), ExcelDataCache.ImportOptions.BlankCellProcessingOptions)
                End If
                ' The options always go in as the fourth element, whether taken from the defaults
                ' or overridden.
                allParams.Add(options)
            End If
            Return New DefaultRuleFunctionParameterInfo(allParams.ToArray())
        End Function
    End Class
End Namespace
