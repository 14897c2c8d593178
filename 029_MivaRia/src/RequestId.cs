/*
 * Lists the kinds of request; None comes first, so it is the enum's default value.
 */
namespace MivaRia {
    public enum RequestId {
        None,
        DrawRubberLine,
    }
}
