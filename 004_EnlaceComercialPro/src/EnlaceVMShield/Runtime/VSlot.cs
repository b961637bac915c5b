/*
 * Value slot that pairs an int Kind with a long Value.
 */
namespace EnlaceVMShield.Runtime
{
    public struct VSlot
    {
        public int Kind;
        public long Value;
    }
}
