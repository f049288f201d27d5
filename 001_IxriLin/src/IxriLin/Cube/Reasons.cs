/*
 * Holds reason codes; Task is the only member and has value zero.
 */
namespace IxriLin.Cube {
    public enum Reasons {
        Task
    }
}
