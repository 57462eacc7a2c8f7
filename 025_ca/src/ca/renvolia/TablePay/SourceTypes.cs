/*
 * Three fixed values; UNDEFINED is 0, the default of an unassigned field.
 */
namespace ca.renvolia.TablePay {
    public enum SourceTypes {
        UNDEFINED = 0,
        NATIVE = 1,
        UNIO = 2
    }
}
