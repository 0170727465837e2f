#!/usr/bin/env bash
# STAND-IN for the installers of the job program and of the mail program, which write the
# registry values GestionFichier reads. Writes them in Mono's per-user registry ($HOME/.mono):
#   DossierJob under SOFTWARE\EXPOPC4.6 (read first by Form1_Load),
#   Programme (the built stubs/EnvoiMail) and UserName under SOFTWARE\Bravitor\SendMailV3.
# Use: bash stubs/InstallRegistre.sh WORK_FOLDER [SENDER]   (no SENDER: UserName is left out)
set -e
[ -n "$1" ] || { echo "usage: $0 WORK_FOLDER [SENDER]" >&2; exit 2; }
ici=$(cd "$(dirname "$0")" && pwd)
registre="$HOME/.mono/registry/CurrentUser/software"
xml() { sed -e 's/&/\&amp;/g' -e 's/</\&lt;/g' -e 's/>/\&gt;/g' <<<"$1"; }
valeur() { printf '<value name="%s"\ntype="string">%s</value>\n' "$1" "$(xml "$2")"; }
mkdir -p "$registre/expopc4.6" "$registre/bravitor/sendmailv3"
{ echo "<values>"; valeur DossierJob "$(cd "$1" && pwd)"; echo "</values>"; } > "$registre/expopc4.6/values.xml"
{
  echo "<values>"
  valeur Programme "$ici/EnvoiMail/bin/Debug/net48/EnvoiMail.exe"
  [ -z "$2" ] || valeur UserName "$2"
  echo "</values>"
} > "$registre/bravitor/sendmailv3/values.xml"
