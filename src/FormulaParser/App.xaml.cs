/*
 * Loads formula modules as plugin assemblies from the Modules folder beside the executable, and
 * walks the WPF visual tree. getModules creates one instance of every type that implements
 * formulaModule. createNew repeats that scan and picks one instance by its internal name.
 * FindChild collects matching descendants recursively.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls.Primitives;
using formulaModuleInterface;
using System.IO;
using System.Reflection;
using System.Windows.Media;
using System.Windows.Controls;

namespace formulaParser
{
    /// <summary>
    /// Логика взаимодействия для App.xaml
    /// </summary>
    public partial class App : Application
    {

        public static List<formulaModule> myModules;
        /// <summary>
        /// Startup folder with a trailing backslash, so a name such as "Modules" can be appended
        /// directly.
        /// </summary>
        public static string full_path = System.Windows.Forms.Application.StartupPath + "\\";
        
        public static List<formulaModule> getModules()
        {
            List<formulaModule> result = new List<formulaModule>();
            DirectoryInfo di = new DirectoryInfo(full_path + "Modules");
            if (!di.Exists) return result;
            Type itf;
            foreach (FileInfo fi in di.GetFiles())
            {
                // A file that cannot be loaded, or whose types cannot be listed or created, is
                // skipped. Instances already added from that file before the exception stay in the
                // result.
                try
                {
                    Assembly asm = Assembly.LoadFile(fi.FullName);
                    foreach (Type t in asm.GetTypes())
                    {
                        itf = t.GetInterface("formulaModuleInterface.formulaModule");
                        if (itf != null)
                        {
                            // CreateInstance needs a public parameterless constructor; a type
                            // without one throws and ends the scan of its file.
                            formulaModule obj = Activator.CreateInstance(t) as formulaModule;
                            result.Add(obj);
                        }
                    }
                }
                catch
                {
                    continue;
                }
            }
            return result;
        }

        /// <summary>
        /// Scans the folder again on every call, so each returned module is a new instance,
        /// separate from App.myModules. The first match by getInternalName wins; null means no
        /// module has that name.
        /// </summary>
        public static formulaModule createNew(String name)
        {
            List<formulaModule> allModules = getModules();
            foreach (formulaModule fm in allModules)
                if (fm.getInternalName() == name)
                {
                    return fm;
                }
            return null;
        }

        /// <summary>
        /// Returns top-most matches: a T is added without searching inside it when childName is
        /// empty, and searched further when its Name differs. With "" and a TextBox inside another
        /// TextBox, only the outer one is returned.
        /// </summary>
        public static List<T> FindChild<T>(DependencyObject parent, string childName) where T : DependencyObject
        {
            
            // Проверяем, не является ли нулем родительский объект
            if (parent == null) return null;


            List<T> foundChild = new List<T>();

            // перебираем всех потомков найденного объекта
            int childrenCount = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < childrenCount; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                // Если очередной потомок хотя бы полученного типа...
                T adequateChild = child as T;

                if (adequateChild == null)
                {
                    foundChild.AddRange(FindChild<T>(child, childName));
                }
                else if (!string.IsNullOrEmpty(childName))
                {
                    var frameworkElement = child as FrameworkElement;
                    // Если задано имя, проверяем его
                    if (frameworkElement != null && frameworkElement.Name == childName)
                    {
                        foundChild.Add(adequateChild);
                    }
                    else foundChild.AddRange(FindChild<T>(child, childName));
                }
                else foundChild.Add(adequateChild);
            

            }
            return foundChild;
        }
    }
}
