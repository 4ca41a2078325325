Imports MilaLia.BO.Business
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing
Imports MilaLia.DAL
Imports MilaLia.Reporting.Model
Imports MilaLia.DAL.Utilities
Imports System.Data.SqlClient
Imports Telerik.Reporting.Drawing
Imports MilaLia.DAL.Entities
Imports Caracterizacao.Config
Imports Telerik.Reporting.Charting
Imports Telerik.Reporting.Charting.Styling
Imports Caracterizacao
Imports Caracterizacao.QuestionarioHtml
Imports MilaLia.Business.Business.Avaliacao
Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Lists each chart the class plan report can draw, grouped under the report heading noted
    ''' above each group. Members take implicit values from 0 in declaration order, so Aluno_Genero
    ''' is 0 and EE_Idade is 42. Inserting or reordering a member shifts every value after it.
    ''' </summary>
    Public Enum GraphType
        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 1.1. Constituição da turma
        Aluno_Genero
        Aluno_Retencoes_no_ano_de_escolaridade_atual
        Aluno_Num_de_retencoes
        Aluno_Ano_de_escolaridade_das_retencoes
        Aluno_Nacionalidade
        Aluno_Idade
        Aluno_ASE
        Aluno_Ensino_articulado
        Aluno_NEE
        Aluno_PLNM

        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 1.2. Retenções, negativas e respetivas causas
        Aluno_Num_de_negativas_no_ano_anterior

        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 2. Contexto familiar
        Aluno_Tens_computador_em_casa
        Aluno_Com_quem_vives_habitualmente
        Aluno_Quantas_horas_costumas_dormir_por_dia
        Aluno_Onde_costumas_tomar_o_pequeno_almoco
        Aluno_Tens_problemas_de_saude
        Aluno_Tomas_alguma_medicacao_habitualmente

        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 3. Estudo, ocupação dos tempos livres e preferência profissional
        Aluno_Em_que_situacao_aprendes_melhor
        Aluno_Em_casa_falas_sobre_escola_estudo
        Aluno_Qual_a_tua_disciplina_favorita
        Aluno_Qual_a_disciplina_de_que_menos_gostas
        Aluno_O_que_contribui_mais_para_o_insucesso_escolar_dos_alunos
        Aluno_Consideraste_um_aluno
        Aluno_Ate_quando_pensas_estudar
        Aluno_Gostas_de_estudar
        Aluno_O_que_costumas_fazer_nos_tempos_livres
        Aluno_Quando_estudas
        Aluno_Onde_costumas_estudar
        Aluno_Tens_ajuda_no_estudo
        Aluno_Que_profissao_gostarias_de_ter

        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 2. Contexto familiar
        Pai_Nacionalidade
        Pai_Form_Academica
        Pai_Sit_Emprego
        Pai_Idade

        ''' <summary>
        ''' The mother's charts fall under the father's family-context heading and repeat his four
        ''' fields in the same order.
        ''' </summary>
        Mae_Nacionalidade
        Mae_Form_Academica
        Mae_Sit_Emprego
        Mae_Idade

        'PLANO DE TURMA > 1.LEVANTAGEM DAS NECESSIDADES DA TURMA > 2. Contexto familiar
        EE_Parentesco
        ''' <summary>
        ''' After Parentesco, the guardian group repeats the parents' four fields in the same order.
        ''' </summary>
        EE_Nacionalidade
        EE_Form_Academica
        EE_Sit_Emprego
        EE_Idade
    End Enum

End Class
