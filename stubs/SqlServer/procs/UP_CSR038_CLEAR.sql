-- Deletes the matching-status work rows of the number.
DELETE FROM CSR038_WORK WHERE SEQ_NO = @p_seqNo;
