/*
 * Exposes an Object, an Int32 and a TestEnum field through Object-typed properties that box on get
 * and cast on set.
 */
using System;
namespace TORLAFEN
{
    class Test
    {
        private Object m_Obj;
        private Int32 m_Int;
        private TestEnum m_Enum;
        Object Obj { get { return m_Obj; } set { m_Obj = value; } }
        Object Int { get { return m_Int; } set { m_Int = (Int32) value; } }
        Object Enum { get { return m_Enum; } set { m_Enum = (TestEnum) value; } }
    }
}
