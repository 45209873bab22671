/*
 * Names the import stages in declared order, so Start is 0 and Complete is 7.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;

namespace Priveren.DMZ.Import;

public enum ImportStage
{
	Start,
	StopServices,
	ReadPackage,
	CleanServer,
	ImportData,
	FinalSettings,
	StartServices,
	Complete
}
