/*
 * Keeps two per-user settings, a start program choice and a path, as named values under one key in
 * HKEY_CURRENT_USER. The typed Set, Get and Delete methods each pass the fixed key path and their
 * own value name to the generic RegSet, RegGet and RegDelete helpers. Those helpers open the key
 * and then write, read or remove a single value.
 */
using System;

using Microsoft.Win32;

namespace IXRITRA.GEOmapperStart
{
    /// <summary>
    /// Saved choices are stored by their number, so renumbering a member changes which program an
    /// existing saved value selects.
    /// </summary>
    public enum eStartProgramme
    {
        GEORG        = 00,
        GEO8_MitGEORG = 1,
        GEO8_OhneGEORG =2,

        OhneIXRITRA = 9999
    }

    public static class RegistryFunktionen
    {
        private const string GEOMapperStartRegPath = @"Software\IXRITRA\GEOmapper";
        private const string StartProgrammRegKey = @"StartAnwendung";
        private const string DokExPfadRegKey = @"DokExPfad";


        public static void SetStartProgramm(eStartProgramme Programm)
        {
            // Converting to int makes SetValue store a number; an enum passed directly would be
            // written as its name string, which RegGet could not cast back.
            RegSet(GEOMapperStartRegPath, StartProgrammRegKey, Convert.ToInt32(Programm));
        }


        public static eStartProgramme GetStartProgramm()
        {
            // OhneIXRITRA is the result when no start program has been saved.
            return RegGet(GEOMapperStartRegPath, StartProgrammRegKey, eStartProgramme.OhneIXRITRA);
        }

        public static void DeleteRegKeyStartProgramm()
        {
            RegDelete(GEOMapperStartRegPath, StartProgrammRegKey);
        }

        public static void SetDokExPfad(string Programm)
        {
            RegSet(GEOMapperStartRegPath, DokExPfadRegKey, Programm);
        }

        public static string GetDokExPfad()
        {
            // An empty string means no path has been saved.
            return RegGet(GEOMapperStartRegPath, DokExPfadRegKey, string.Empty);
        }

        public static void DeleteRegKeyDokExPfad()
        {
            RegDelete(GEOMapperStartRegPath, DokExPfadRegKey);
        }

        /// <summary>
        /// Wert in Registry eintragen
        /// </summary>
        public static void RegSet<T>(string Pfad, string Feldname, T Value)
        {
            using (RegistryKey myKey = Registry.CurrentUser.CreateSubKey(Pfad))
                myKey.SetValue(Feldname, Value);
        }


        /// <summary>
        /// Wert in Registry auslesen
        /// </summary>
        /// <param name="Default">Defaultwert, wenn nicht gefunden</param>
        public static T RegGet<T>(string Pfad, string Feldname, T Default)
        {
            // CreateSubKey also creates the key on a read. The cast throws if the stored type does
            // not match T.
            using (RegistryKey myKey = Registry.CurrentUser.CreateSubKey(Pfad))
                return (T)myKey.GetValue(Feldname, Default);
        }

        /// <summary>
        /// Key aus Registry löschen
        /// </summary>
        public static void RegDelete(string Pfad, string Key)
        {
            // DeleteValue throws when the value is absent, so this catch turns deleting a missing
            // value into a silent no-op. It also hides any other failure.
            try
            {
                using (RegistryKey myKey = Registry.CurrentUser.CreateSubKey(Pfad))
                    myKey.DeleteValue(Key);
            }
            catch (Exception)
            {
                // Fehlermeldungen sind nicht vorgesehen
            }
        }
    }
}
