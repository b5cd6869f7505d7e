/*
 * Assembly-internal delegate that takes a page number and returns a bool.
 */
namespace CalraVia.SDC.Manager
{
    internal delegate bool PageChangingEventHandler(int pageNumber);
}
