#!/usr/bin/env bash
# Stand-in for the add-in's update server (Cập nhật): Python's http.server on 127.0.0.1 serving a folder
# with the manifest update.json and an installer file, for a try in the start program.
# Usage: bash stubs/UpdateServer/serve.sh [port] [version]   (Ctrl+C stops it)
# It also points the start program's UpdateBaseUrl setting (My.Settings, user scope) at this server:
# Mono keeps user settings in ~/.local/share/<company>/<exe>_Url_<sha1 of file://exe>/user.config.
set -e
here="$(cd "$(dirname "$0")/../.." && pwd)"
port="${1:-8780}"
version="${2:-9.9.0}"
url="http://127.0.0.1:$port/"
dir="$(mktemp -d)"
# The installer: a small .NET program (mono runs it) that notes the install in /tmp/AlviVex_Setup.log.
cat > "$dir/setup.cs" <<'CS'
class Setup { static void Main() { System.IO.File.AppendAllText("/tmp/AlviVex_Setup.log", "installed " + System.DateTime.Now + "\n"); } }
CS
mcs -out:"$dir/AlviVex_Setup.exe" "$dir/setup.cs" > /dev/null
cat > "$dir/update.json" <<JSON
{"version": "$version", "releaseDate": "$(date +%d/%m/%Y)", "title": "AlviVex $version",
 "releaseNotes": "✨ Bản thử từ máy chủ cập nhật cục bộ\n- Sửa lỗi và cải thiện hiệu năng",
 "mandatory": false, "downloadUrl": "${url}AlviVex_Setup.exe"}
JSON

exe="$here/stubs/ExcelHost/bin/Debug/net48/ExcelHost.exe"
conf="$HOME/.local/share/ExcelHost/ExcelHost.exe_Url_$(printf 'file://%s' "$exe" | sha1sum | cut -d' ' -f1)/user.config"
mkdir -p "$(dirname "$conf")"
cat > "$conf" <<XML
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <configSections>
    <sectionGroup name="userSettings" type="System.Configuration.UserSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089">
      <section name="BelneLia.MySettings" type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" requirePermission="false" />
    </sectionGroup>
  </configSections>
  <userSettings><BelneLia.MySettings>
  <setting name="UpdateBaseUrl" serializeAs="String"><value>$url</value></setting>
  </BelneLia.MySettings></userSettings>
</configuration>
XML
echo "UpdateBaseUrl = $url (in $conf); serving $dir"
exec python3 -m http.server "$port" --bind 127.0.0.1 --directory "$dir"
