// Stand-in for VBA.ErrObject from the VBA type library: an empty interface, only so that
// NorvoRa's Monitoring signature compiles. Nothing here calls it.
namespace VBA
{
    public interface ErrObject
    {
    }
}
