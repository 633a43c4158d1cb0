#!/usr/bin/env bash
# Prepares a folder for the program to run in under Mono. The database access file is
# "C:\Taltedex_\Banco\<name>.txt" relative to it: StreamReader and StreamWriter map the "\" to
# C:/Taltedex_/Banco/<name>.txt, while File.Exists looks for a file with that very name, "\"
# included. So the file is kept under the name File.Exists looks for, and the mapped path links
# to it.
set -e
cd "$1"
mkdir -p "C:/Taltedex_/Banco" home
for arquivo in AcessoBancoDadosSat.txt AcessoBancoDadosSistema.txt; do
  ln -sfn "../../../C:\\Taltedex_\\Banco\\$arquivo" "C:/Taltedex_/Banco/$arquivo"
done
