/*
 * Declares an assembly-internal callback type that takes one string.
 */
namespace nsVeldeRel
{
	internal delegate void MessageDelegate(string msg);
}
