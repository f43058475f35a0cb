' Stores export settings for a school year and organic unit, then offers one generator per dataset
' (student, curricular plan, teacher, class/room). Each dataset can be returned as an object or as
' a JSON string serialized with ServiceStack.Text.
Imports System.Data.SqlClient
Imports InovarDal
Imports InovarServices
Imports ServiceStack
Imports ServiceStack.Text
Imports InovarServices.GLOBAL_

Public Class Exportacao

    ''' <summary>
    ''' The settings go into SharedVars instead of instance fields, so building another Exportacao
    ''' overwrites them for every instance. After that, the MISI subject check runs with the fixed
    ''' argument 1 and a caller tag.
    ''' </summary>
    Sub New(anoLetivo As Integer, codUnidadeOrganica As String, dataExportacao As DateTime, versao As String, temProfissional As Boolean, temRecorrente As Boolean, temEFA As Boolean, software As String)
        SharedVars.AnoLetivo = anoLetivo
        SharedVars.CodUnidadeOrganica = codUnidadeOrganica
        SharedVars.DataExportacao = dataExportacao
        SharedVars.Versao = versao
        SharedVars.temProfissional = temProfissional
        SharedVars.temRecorrente = temRecorrente
        SharedVars.temEFA = temEFA
        SharedVars.Software = software
        Dim misiService As New MISIService
        misiService.VerificaDisciplinasTurmaMISI(1, anoLetivo, "ExportacaoIGEFE - New", temProfissional)
    End Sub
    Public Function GetAluno() As EXP_Aluno_IGEFE.JS_Aluno
        Return New ExpAluno().Generate
    End Function
    ''' <summary>
    ''' Like the other _JSON methods, this calls the matching Get method, so every call builds a new
    ''' generator and regenerates the data rather than reusing an earlier result.
    ''' </summary>
    Public Function GetAluno_JSON() As String
        Return GetAluno().ToJson
    End Function
    Public Function GetPlanoCurricular() As EXP_PlanoCurricular_IGEFE.JS_PlanoCurricular
        Return New ExpPlanoCurricular().Generate
    End Function
    Public Function GetPlanoCurricular_JSON() As String
        Return GetPlanoCurricular().ToJson
    End Function
    Public Function GetProfessor() As EXP_Professor_IGEFE.JS_Professor
        Return New ExpProfessor().Generate
    End Function
    Public Function GetProfessor_JSON() As String
        Return GetProfessor().ToJson
    End Function
    Public Function GetTurmaSala() As EXP_TurmaSala_IGEFE.JS_TurmaSala
        Return New ExpTurmaSala().Generate
    End Function
    Public Function GetTurmaSala_JSON() As String
        Return GetTurmaSala().ToJson
    End Function

    Public Function ValidaCodigosEscola() As String
        Return String.Empty

    End Function
   
End Class
