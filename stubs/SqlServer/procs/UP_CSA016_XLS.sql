-- Report 1, Beta for Customer: the customer's rows of the branch between the two dates, and their count.
SELECT SALE_DATE, CUST_CODE, ITEM, QTY FROM CSA016
WHERE SALE_DATE BETWEEN @p_BDate AND @p_EDate AND CUST_CODE = @p_CustCode AND BRANCH = @p_BRANCH;
SELECT count(*) AS "@totalRow" FROM CSA016
WHERE SALE_DATE BETWEEN @p_BDate AND @p_EDate AND CUST_CODE = @p_CustCode AND BRANCH = @p_BRANCH;
