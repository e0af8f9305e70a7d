/*
 * Holds an application title, version and hash code, parsed from or written as a comma-separated
 * strong-name string.
 */
using System;
using System.Text.RegularExpressions;

namespace TORLAFEN.HashTools
{
  public class Certificate
  {
    private string m_AppTitle;
    private string m_Version;
    private string m_HashCode;

    public string AppTitle { get { return m_AppTitle; } }
    public string Version { get { return m_Version; } }
    public string HashCode { get { return m_HashCode; } }

    public Certificate(string AppTitle, string Version, string HashCode)
    {
      m_AppTitle = AppTitle;
      m_Version = Version;
      m_HashCode = HashCode;
    }

    public Certificate(string Value)
    {
      Parse(Value);
    }

    public void Parse(string Value)
    {
      Regex CertificateWithCulture = new Regex(@"^(?<AppName>.*?),\s\bVersion=\b(?<Version>.*?),\s\bCulture=\b(?<Culture>.*?),\s\bPublicKeyToken=(?<HashCode>.*)$");
      Regex CertificateNoCulture = new Regex(@"^(?<AppName>.*?),\s\bVersion=\b(?<Version>.*?),\s\bHashCode=(?<HashCode>.*)$");
      Match foundWithCulture = CertificateWithCulture.Match(Value);
      Match foundNoCulture = CertificateNoCulture.Match(Value);
      // The Culture form is tried first, and its Culture group is discarded. For "App,
      // Version=1.0, Culture=neutral, PublicKeyToken=abc" the parts are "App", "1.0" and "abc",
      // while "App, Version=1.0, HashCode=abc" matches the second form.
      Match found = foundWithCulture.Success ? foundWithCulture : (foundNoCulture.Success ? foundNoCulture : null);
      if (found != null)
      {
        m_AppTitle = found.Groups["AppName"].Value;
        m_Version = found.Groups["Version"].Value;
        m_HashCode = found.Groups["HashCode"].Value;
      }
      else
      {
        // Text matching neither form does not throw; it falls back to these placeholder values.
        m_AppTitle = "Unknown App";
        m_Version = "";
        m_HashCode = "";
      }
    }

    public string AppTitleVersion
    {
      get { return string.Format("{0} {1}", m_AppTitle, m_Version); }
    }

    public string StrongName
    {
      get { return ToString(); }
    }

    public override string ToString()
    {
      // Output always uses the HashCode form, so a parsed Culture string comes back as "App,
      // Version=1.0, HashCode=abc" and Parse accepts it again.
      return string.Format("{0}, Version={1}, HashCode={2}", m_AppTitle, m_Version, m_HashCode);
    }
  }
}
