/*
 * Enumerates the four named solver choices available as an option value.
 */
namespace Kangaroo.Options
	{
	public enum SolverType
		{
		VelocityVerlet,
        YoshidaSymplectic, 
        Archimedes,
        ArchimedesRK4
	}}
