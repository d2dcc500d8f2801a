/*
 * WPF settings panel for the plugin. It binds to the live settings object, records its dispatcher
 * in Main.UIThread for use from other threads, lets the admin edit the lobby browser mod list in a
 * collection editor, and can show or hide the lobby tab.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Torch.Views;

namespace Nexus.UI
{
    public partial class UserControlInterface : UserControl
    {
        public UserControlInterface()
        {
            // Bindings therefore edit the loaded Settings instance in place.
            DataContext = Main.Config;
            Main.UIThread = Dispatcher;
            InitializeComponent();
        }    
        void BulkModEdit_Click(object sender, RoutedEventArgs e)
        {
            CollectionEditor Editor = new CollectionEditor();
            List<ulong> List = Main.Config.LobbyBrowserMods.ToList();

            Editor.Edit(List, "Mods");
            List.RemoveAll(m => !List.Contains(m));

            foreach (ulong id in List)
            {
                if (!List.Any(m => m == id))
                {
                    List.Add(id);
                }
            }

            Main.Config.LobbyBrowserMods.Clear();
            Main.Config.LobbyBrowserMods = new ObservableCollection<ulong>(List);
        }

        public void UpdateVisibility(bool visible)
        {
            // Invoke marshals onto this control's dispatcher, so callers can use it from any
            // thread. Hidden still reserves the tab's layout space.
            Dispatcher.Invoke(() => {
                if (visible)
                    LobbyTab.Visibility = Visibility.Visible;
                else
                    LobbyTab.Visibility = Visibility.Hidden;
            });
        }
    }
}
