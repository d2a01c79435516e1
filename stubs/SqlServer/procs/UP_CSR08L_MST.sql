-- Report 4, Broker Commission Payable: the branch's rows of the process date.
SELECT PROCESS_DATE, BROKER, COMMISSION FROM CSR08L WHERE PROCESS_DATE = @PROCESS_DATE AND BRANCH = @p_BRANCH;
