/*
 * Declares a constraint contract whose Apply may modify or replace the referenced particle list.
 */
using System.Collections.Generic;

using Kangaroo.Joey;
namespace Kangaroo.Joey
{
	public interface Constraint
		{
		void Apply(ref List<Particle> P);
		}
	}
