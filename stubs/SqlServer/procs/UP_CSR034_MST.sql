-- Report 2, Beta3 (Money): the maker's rows of the branch between the two dates.
SELECT TRADE_DATE, MAKER_CODE, MATERIAL, AMOUNT FROM CSR034
WHERE TRADE_DATE BETWEEN @p_BDate AND @p_EDate AND MAKER_CODE = @p_maker_code AND BRANCH = @p_BRANCH;
