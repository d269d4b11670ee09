/*
 * Wraps a Flowsheet in a Java.Lang.Object for Java-typed slots.
 */
using System;
using Java.Lang;

namespace LanleFen
{
	public class FlowsheetWrapper : Java.Lang.Object
	{
        public Flowsheet fs;
	}
}
