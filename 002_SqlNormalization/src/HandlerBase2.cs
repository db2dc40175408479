/*
 * Empty abstract base class whose constructor only subclasses can call.
 */
namespace SqlNormalization
{
	internal abstract class HandlerBase2
	{
		protected HandlerBase2() { }
	}
}
