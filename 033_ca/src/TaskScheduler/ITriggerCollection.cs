using System.Runtime.InteropServices;

namespace TaskScheduler
{
    /// <summary>
    /// Late-bound COM view of a task's trigger collection; ITaskDefinition.Triggers hands it
    /// out. No member of it is called.
    /// </summary>
    [GuidAttribute("85DF5081-1B24-4F32-878A-D9D14DF4CB77")]
    [ComImport()]
    [TypeIdentifier()]
    public interface ITriggerCollection
    {
    }
}
