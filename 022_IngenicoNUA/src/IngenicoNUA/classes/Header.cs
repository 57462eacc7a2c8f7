/*
 * Holds two string properties that stay null until assigned.
 */
namespace IngenicoNUA.classes
{
    public class Header
    {
        public string flow_id { get; set; }
        public string endpoint { get; set; }
    }
}
