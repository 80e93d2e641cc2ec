# Stand-ins, start helper: sourced from the repo root as "source stubs/server/serve.sh NAME" by
# start.sh and tests.sh. Builds the stand-in server, player and browser, puts the browser's
# xdg-open first on PATH, starts stubs/server on a free port of 127.0.0.1 (port in
# run/NAME-server.port, log in run/NAME-server.log), exports http_proxy so every HTTP request
# goes to it, and stops it when the sourcing script exits.
dotnet build -nologo -v q stubs/server/StubServer.vbproj
dotnet build -nologo -v q stubs/player/Player.vbproj
dotnet build -nologo -v q stubs/browser/Browser.vbproj
export PATH="$PWD/stubs/browser:$PATH"
mkdir -p run
stub_server_port_file="run/$1-server.port"
: > "$stub_server_port_file"
mono stubs/server/bin/Debug/net48/StubServer.exe 0 stubs/server/catalogue.xml > "$stub_server_port_file" 2> "run/$1-server.log" &
stub_server_pid=$!
trap 'kill $stub_server_pid 2>/dev/null || true' EXIT
trap 'exit 130' INT TERM
for _ in $(seq 100); do [ -s "$stub_server_port_file" ] && break; sleep 0.1; done
[ -s "$stub_server_port_file" ] || { echo "stand-in server did not start, see run/$1-server.log" >&2; exit 1; }
export http_proxy="http://127.0.0.1:$(head -1 "$stub_server_port_file")/"
