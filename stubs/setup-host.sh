#!/usr/bin/env bash
# Does on this Linux host what Windows and its installers do for the agent (see README):
# a one-byte ANSI code page, the registry values that the agent's prerequisite checks read
# (.NET 4.8 installed, PowerShell 3 or later installed), and pwsh on the PATH.
# Meant to be sourced: it exports LC_ALL and MONO_IOMAP for what runs after it.
set -e
locale -a | grep -qi '^en_US.iso88591$' || localedef -i en_US -f ISO-8859-1 en_US.ISO-8859-1
export LC_ALL=en_US.ISO-8859-1 MONO_IOMAP=all

registry_value() { # $1 key under LocalMachine (lower case, as Mono keeps it), $2 name, $3 type, $4 value
  mkdir -p "/etc/mono/registry/LocalMachine/$1"
  printf '<values>\n<value name="%s"\ntype="%s">%s</value>\n</values>\n' "$2" "$3" "$4" > "/etc/mono/registry/LocalMachine/$1/values.xml"
}
registry_value "software/microsoft/net framework setup/ndp/v4/full" Release int 528040
registry_value "software/microsoft/powershell/3" Install string 1

if ! command -v pwsh >/dev/null; then
  dotnet tool install --tool-path /opt/pwsh PowerShell --version 7.6.10 >/dev/null
  ln -sf /opt/pwsh/pwsh /usr/local/bin/pwsh
fi
set +e
