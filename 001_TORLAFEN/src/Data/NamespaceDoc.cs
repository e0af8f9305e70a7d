/*
 * Declares an empty internal class with no members in TORLAFEN.Data.
 */
namespace TORLAFEN.Data {
	internal class NamespaceDoc {
	}
}
