#!/bin/bash
# Inicio de InicioSistema con sus stand-ins: compila, pone UnRar y Stock.exe junto a InicioSistema.exe,
# levanta el servidor de actualizaciones (http.server de Python en 127.0.0.1:8000, sirviendo stubs/servidor),
# ejecuta el programa desde esa carpeta y detiene el servidor cuando el programa termina.
cd "$(dirname "$0")/.." || exit 1
dotnet build src || exit 1
salida=src/bin/Debug/net48
cp stubs/UnRar stubs/Stock.exe "$salida"
python3 -m http.server 8000 --bind 127.0.0.1 --directory stubs/servidor >/dev/null 2>&1 &
servidor=$!
trap 'kill $servidor' EXIT
sleep 1
cd "$salida" || exit 1
# Mono no inicia un programa con ruta relativa (".\UnRar"): la ubicación "." pasa a ser la ruta completa de esta carpeta
sed -i "s|ubicacion=\"\.\"|ubicacion=\"$PWD\"|" Elrivo2.xml
MONO_IOMAP=all mono InicioSistema.exe
