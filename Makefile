# PC Sweeper, its Setup and the stand-ins for Windows in stubs/, built and run under Mono.
#   make test    builds everything and runs all tests, one project at a time (on a display of
#                their own, with xvfb-run: both use the clipboard and the hotkeys)
#   make start   starts PC Sweeper in the tray of $(DISPLAY)
#   make setup   starts PC Sweeper Setup
CONFIG ?= Release
DISPLAY ?= :1
APP := 001_part/src/bin/$(CONFIG)/net48
SETUP := 002_part/src/bin/$(CONFIG)/net48
# Mono's Startup folder is "" (the working directory): both programs start in the same one.
STARTUP := $(HOME)/.config/autostart
# The native stand-ins, for the programs and the tests alike.
STUBS := MONO_IOMAP=all LD_LIBRARY_PATH=$(CURDIR)/stubs/bin LD_PRELOAD=$(CURDIR)/stubs/bin/libprocname.so
RUN := cd $(STARTUP) && DISPLAY=$(DISPLAY) $(STUBS) \
	BROWSER=$(CURDIR)/stubs/browser ALSA_CONFIG_PATH=/usr/share/alsa/alsa.conf:$(CURDIR)/stubs/asoundrc

build: stubs/bin/libuser32.so stubs/bin/libshell32.so stubs/bin/libprocname.so
	dotnet build PCSweeper.slnx -c $(CONFIG)
	cp stubs/bin/*.dll $(APP)/
	cp stubs/bin/WScriptShell.dll $(SETUP)/

stubs/bin/lib%.so: stubs/%.c
	mkdir -p stubs/bin
	gcc -shared -fPIC -O2 -Wall -o $@ $< -lX11 -lXss -lpthread -ldl

test: build
	for t in tests/App.Tests/App.Tests.vbproj tests/Setup.Tests/Setup.Tests.csproj; do \
		$(STUBS) xvfb-run -a -s "-screen 0 1280x800x24" dotnet test $$t -c $(CONFIG) --no-build || exit 1; done

# A display with a system tray, started when there is none, and the Startup and Desktop folders.
desktop:
	xdpyinfo -display $(DISPLAY) >/dev/null 2>&1 || { Xvfb $(DISPLAY) -screen 0 1280x800x24 & sleep 2; }
	xwininfo -display $(DISPLAY) -root -children | grep -q '"trayer"' || { DISPLAY=$(DISPLAY) trayer --edge bottom --align right \
		--widthtype pixel --width 120 --height 32 & sleep 1; }
	mkdir -p $(STARTUP) $(HOME)/Desktop

start: build desktop
	$(RUN) mono $(CURDIR)/$(APP)/PCSweeper.exe

setup: build desktop
	$(RUN) mono $(CURDIR)/$(SETUP)/PCSweeperSetup.exe

.PHONY: build test desktop start setup
