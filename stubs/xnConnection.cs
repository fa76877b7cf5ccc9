// Stand-in for ZenrorioComDatabase.xnConnection from another component's type library: an empty
// interface, only so that ConceptComTimeSurvey's Initialize signature compiles.
namespace ZenrorioComDatabase
{
    public interface xnConnection
    {
    }
}
