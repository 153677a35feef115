using System.Xml;

namespace formulaModuleInterface
{
    /// <summary>
    /// A plug-in part of a formula. The formula editor loads every class that implements it from
    /// its Modules folder, lists it in the Конструктор menu and places it in the formula.
    /// </summary>
    public interface formulaModule
    {
        /// <summary>The name shown in the Конструктор menu.</summary>
        string getName();

        /// <summary>An identifier: the menu item's name and the type attribute of the saved node.</summary>
        string getInternalName();

        /// <summary>Places another module inside this one; restoring is true while a saved formula is loaded.</summary>
        void addControl(formulaModule module, bool restoring);

        /// <summary>True while this module itself has the keyboard focus.</summary>
        bool focused();

        /// <summary>This module's part of the formula as text, nested modules included.</summary>
        string getString();

        /// <summary>Writes this module as a "node" element.</summary>
        void serialize(XmlWriter writer);

        /// <summary>Reads this module back from the subtree of its "node" element.</summary>
        void restore(XmlReader reader);
    }
}
