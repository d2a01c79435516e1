-- Hands out a new number for the matching-status work rows.
INSERT INTO CSR038_SEQ DEFAULT VALUES;
SELECT last_insert_rowid() AS "@p_seqNo";
