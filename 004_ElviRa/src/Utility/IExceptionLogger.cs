/*
 * A contract with one method, Log, which takes an Exception.
 */
using System;

namespace ElviRa {
	public interface IExceptionLogger {
		void Log(Exception e);
	}
}
