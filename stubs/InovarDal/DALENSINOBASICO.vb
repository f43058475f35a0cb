' Stand-in for InovarDal.DALENSINOBASICO, the generated SubSonic DAL of the regular database:
' table names, column names and the classes the library loads, with the members it uses.
Imports InovarMais.Core.[Shared]
Imports SubSonic

Namespace InovarDal.DALENSINOBASICO

    Partial Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.Select
            Return New SubSonic.Select(columns)
        End Function
    End Class

    Public Class Tables
        Public Const Turma As String = "M_Turma"
        Public Const OfertaCurricular As String = "M_OfertaCurricular"
        Public Const MatrizCurricular As String = "C_MatrizCurricular"
        Public Const Curso As String = "C_Curso"
        Public Const Disciplina As String = "C_Disciplina"
        Public Const TurmaAgrupadaParaMISI As String = "D_TurmaAgrupadaParaMISI"
    End Class

    ''' <summary>
    ''' Turma holds only its schema and column names. It has no constructor, does not inherit
    ''' ActiveRecord and declares no properties, so this class cannot load rows of M_Turma.
    ''' </summary>
    Public Class Turma
        Public Shared ReadOnly Schema As New TableSchema.Table(Tables.Turma, BdItem.Regular)
        Public Class Columns
            Public Const Pk_Turma As String = "PK_Turma"
            Public Const Designacao As String = "Designacao"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Escola As String = "FK_Escola"
            Public Const Fk_Ano As String = "FK_Ano"
        End Class
    End Class

    ''' <summary>
    ''' OfertaCurricular, MatrizCurricular, Curso and Disciplina carry column names only, with no
    ''' Schema field, so DB.Update(Of T) throws for any of them.
    ''' </summary>
    Public Class OfertaCurricular
        Public Class Columns
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const Fk_MatrizCurricular As String = "FK_MatrizCurricular"
        End Class
    End Class

    Public Class MatrizCurricular
        Public Class Columns
            Public Const Pk_MatrizCurricular As String = "PK_MatrizCurricular"
            Public Const Fk_Curso As String = "FK_Curso"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
        End Class
    End Class

    Public Class Curso
        Public Class Columns
            Public Const Pk_Curso As String = "PK_Curso"
            Public Const Fk_NivelEnsino As String = "FK_NivelEnsino"
        End Class
    End Class

    Public Class Disciplina
        Public Class Columns
            Public Const Pk_Disciplina As String = "PK_Disciplina"
        End Class
    End Class

    Public Class DisciplinaTurmaMISI
        Public Shared ReadOnly Schema As New TableSchema.Table("D_DisciplinaTurmaMISI", BdItem.Regular)
        Public Class Columns
            Public Const CodigoMISI As String = "CodigoMISI"
            Public Const ParametroDisciplinaMISI As String = "ParametroDisciplinaMISI"
            Public Const Fk_MatrizCurricular As String = "FK_MatrizCurricular"
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const AppItem As String = "AppItem"
            Public Const Igefe As String = "Igefe"
            Public Const ExportarParaMISI As String = "ExportarParaMISI"
        End Class
    End Class

    Public Class TipoDisciplinaSecundario
        Public Shared ReadOnly Schema As New TableSchema.Table("C_TipoDisciplinaSecundario", BdItem.Regular)
        Public Class Columns
            Public Const Pk_TipoDisciplina As String = "Pk_TipoDisciplina"
            Public Const Designacao As String = "Designacao"
        End Class
    End Class

    Public Class TurmaAgrupadaParaMISI
        Public Shared ReadOnly Schema As New TableSchema.Table(Tables.TurmaAgrupadaParaMISI, BdItem.Regular)
        Public Class Columns
            Public Const Fk_TurmaAgrupada As String = "FK_TurmaAgrupada"
            Public Const Regular As String = "Regular"
            Public Const Profissional As String = "Profissional"
            Public Const Recorrente As String = "Recorrente"
        End Class
        Public Property Fk_TurmaAgrupada As Integer
        Public Property Fk_TurmaPrincipal As Integer
    End Class

    Public Class TurmaAgrupadaParaMISICollection
        Inherits ActiveList(Of TurmaAgrupadaParaMISI, TurmaAgrupadaParaMISICollection)
        Public Sub New()
            MyBase.New(TurmaAgrupadaParaMISI.Schema)
        End Sub
    End Class

    ''' <summary>A module (its UFCD code in Cod) of a vocational course's subject.</summary>
    Public Class MatrizModuloVocacional
        Public Shared ReadOnly Schema As New TableSchema.Table("C_MatrizModuloVocacional", BdItem.Regular)
        Public Class Columns
            Public Const Pk_MatrizModuloVocacional As String = "PK_MatrizModuloVocacional"
        End Class
        Public Property Pk_MatrizModuloVocacional As Integer
        Public Property Fk_MatrizCurricular As Integer
        Public Property Cod As String
    End Class

    Public Class MatrizModuloVocacionalCollection
        Inherits ActiveList(Of MatrizModuloVocacional, MatrizModuloVocacionalCollection)
        Public Sub New()
            MyBase.New(MatrizModuloVocacional.Schema)
        End Sub
    End Class

End Namespace
