// Client side of DynamicXaml: the functions that its server-side commands call, run against
// the Silverlight 1.0 plug-in that the control renders with its ClientID as id.

var EvleNex_Listeners = {};

function EvleNex_Content(id) {
    return document.getElementById(id).content;
}

function EvleNex_Find(id, name) {
    return EvleNex_Content(id).findName(name);
}

function EvleNex_Canvas(id, canvasName) {
    return canvasName ? EvleNex_Find(id, canvasName) : EvleNex_Content(id).root;
}

function CreateXaml(id, xaml, canvasName) {
    EvleNex_Canvas(id, canvasName).children.add(EvleNex_Content(id).createFromXaml(xaml));
}

function ClearXaml(id, canvasName) {
    EvleNex_Canvas(id, canvasName).children.clear();
}

function SetValue(id, name, property, value) {
    EvleNex_Find(id, name)[property] = value;
}

function PlayAnimation(id, storyboard, target) {
    var board = EvleNex_Find(id, storyboard);
    board.stop();
    board["Storyboard.TargetName"] = target;
    board.begin();
}

function PlayAnimation2(id, storyboard, target, autoReverse, repeatBehavior) {
    var board = EvleNex_Find(id, storyboard);
    board.stop();
    board.AutoReverse = autoReverse;
    board.RepeatBehavior = repeatBehavior;
    PlayAnimation(id, storyboard, target);
}

function ResetAnimation(id, storyboard) {
    EvleNex_Find(id, storyboard).stop();
}

function AddHandler(id, name, eventName, handlerName) {
    var token = EvleNex_Find(id, name).addEventListener(eventName, window[handlerName]);
    EvleNex_Listeners[[id, name, eventName, handlerName].join("/")] = token;
}

function RemoveHandler(id, name, eventName, handlerName) {
    var key = [id, name, eventName, handlerName].join("/");
    EvleNex_Find(id, name).removeEventListener(eventName, EvleNex_Listeners[key]);
    delete EvleNex_Listeners[key];
}

function SupportDragDrop(id, name) {
    var element = EvleNex_Find(id, name);
    var last = null;
    EvleNex_Listeners[id + "/" + name + "/drag"] = {
        MouseLeftButtonDown: element.addEventListener("MouseLeftButtonDown", function (sender, e) {
            last = e.getPosition(null);
            sender.captureMouse();
        }),
        MouseMove: element.addEventListener("MouseMove", function (sender, e) {
            if (last == null) return;
            var position = e.getPosition(null);
            sender["Canvas.Left"] += position.x - last.x;
            sender["Canvas.Top"] += position.y - last.y;
            last = position;
        }),
        MouseLeftButtonUp: element.addEventListener("MouseLeftButtonUp", function (sender, e) {
            if (last == null) return;
            last = null;
            sender.releaseMouseCapture();
            PartialPostback_DragDrop(sender, e);
        })
    };
}

function DiscourageDragDrop(id, name) {
    var key = id + "/" + name + "/drag";
    var element = EvleNex_Find(id, name);
    for (var eventName in EvleNex_Listeners[key]) {
        element.removeEventListener(eventName, EvleNex_Listeners[key][eventName]);
    }
    delete EvleNex_Listeners[key];
}
