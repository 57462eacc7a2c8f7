/*
 * Bundles a header and a resource, both created on construction so neither starts null.
 */
namespace IngenicoNUA.classes
{
    public class Event
    {
        public Header header { get; set; } = new Header();
        public Resource resource { get; set; } = new Resource();
    }
}
