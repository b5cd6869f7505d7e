/*
 * Declares the public delegates that report node count changes, linked property values and
 * property edits to subscribers.
 */
namespace CalraVia.GalviVex
{
    public delegate void DynamicNodeCountChangedEventHandler(int idPublischer, string nodeId, int count, bool ismodified);
    public delegate void LinkedPropertyValueChangedEventHandler(int id, string linkedNode, string value);
    public delegate void PropertyModifiedEventHandler(int idPublisher, string nodeId, string linkedNode, string nodeValue);
}
