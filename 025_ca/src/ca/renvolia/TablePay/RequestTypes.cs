/*
 * Gives each request kind a fixed integer. UNDEFINED is 0, the value of an unassigned field, and
 * the numbers do not follow declaration order: query = 20 comes after QUEUE_CLEARQUEUE = 50.
 */
namespace ca.renvolia.TablePay {
    public enum RequestTypes {
        UNDEFINED = 0,
        ADMIN_CLOSEBATCH = 1,
        QUERY_CHECKBYCHECKNUMBER = 5,
        QUERY_CHECKSBYSERVERNUMBER = 6,
        QUERY_CHECKSBYTABLENUMBER = 7,
        QUERY_TABLESBYSERVERNUMBER = 8,
        TRANSACTION_BEGIN = 10,
        TRANSACTION_CANCEL = 11,
        TRANSACTION_COMPLETE = 12,
        TRANSACTION_SPLITCHECK = 15,
        QUEUE_CLEARQUEUE = 50,
        query = 20,
        queryReceipt = 30,
        queryReceiptByRenvoliaTransId = 31,
        queryTransactionHistory = 40,
        postPayment = 90,
        postPaymentSimple = 91,
        postSurvey = 95,
        suspendPayment = 99
    }
}
