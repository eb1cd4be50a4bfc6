-- =====================================================================================
-- sbox.sql: database sbox, in SQL Server's dialect (T-SQL). Holds the telephony call id of
-- each occurrence's recording; RelatGeral_Ocorrencia.aspx.vb reads it with the three-part
-- name sbox.dbo.OCORRENCIA_IDGRAVACAO (TOP 1 CallingID WHERE OcorrenciaID = ...).
--
-- Run it while connected to the database sbox; batches are separated by GO lines.
-- =====================================================================================

CREATE TABLE [dbo].[OCORRENCIA_IDGRAVACAO] (
    [OcorrenciaID] bigint NOT NULL,
    [CallingID] nvarchar(50) NULL
)
GO
