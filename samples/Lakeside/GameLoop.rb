# Lakeside Story: the game loop. The player runs it as GameLoop.new(MyGame).
class GameLoop < Ixteria::Foundation::Runtime::BasicGameLoopGameComponent
  def initialize(game)
    super(game)
    @game = game
  end

  def Initialize
    self.Enabled = true
  end

  # Loads the package's pictures and sounds, builds the pages in a frame and shows the title.
  def LoadContent
    @game.LoadAllTexutres
    @game.LoadAllAudios
    @game.LoadAllEffect
    @game.RootFrame = Ixteria::UI::Compoents::Frame.new(@game)
    @game.LoadAllPages
    visits = 0
    visits = @game.GlobalStatus["Visits"] if @game.GlobalStatus.ContainsKey("Visits")
    @game.GlobalSetValue("Visits", visits + 1)
    @game.RootFrame.Navigation(@game.Pages["Title"])
  end

  def UnloadContent
  end

  def Update(game_time)
    # Escape leaves the game; the player saves GlobalStatus on the way out.
    keys = Microsoft::Xna::Framework::Input::Keyboard.GetState
    @game.Exit if keys.IsKeyDown(Microsoft::Xna::Framework::Input::Keys.Escape)
  end

  def Draw(game_time)
  end
end
