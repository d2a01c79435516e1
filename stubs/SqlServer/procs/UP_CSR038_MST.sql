-- Report 3, Matching Status: fills the work rows of the number for the cut date and branch, and returns them.
INSERT INTO CSR038_WORK SELECT @p_seqNo, CUT_DATE, BRANCH, CONTRACT, WEIGHT, @p_userId FROM CSR038
WHERE CUT_DATE = @p_CutDate AND BRANCH = @p_BRANCH;
SELECT * FROM CSR038_WORK WHERE SEQ_NO = @p_seqNo;
